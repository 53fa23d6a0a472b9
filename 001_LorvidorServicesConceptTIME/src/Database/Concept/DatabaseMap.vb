Namespace Global.Lorvidor.Services.Database.Concept
  ''' <summary>
  ''' Map of the exported tables (by CTTAB) and of the denormalizers (by group, then by name), read
  ''' from DatabaseMap.json.
  ''' </summary>
  Public Class DatabaseMap
    Public Property Tables As New Dictionary(Of String, Table)
    Public Property Denormalizers As New Dictionary(Of String, Dictionary(Of String, Denormalizer))

    ''' <summary>
    ''' A source table and its collection; Fields maps SQL columns to document fields.
    ''' </summary>
    Public Class Table
      Public Property Collection As String
      Public Property Fields As Dictionary(Of String, String)
      Public Property IdField As String
      Public Property Query As String()
      Public Property Denormalizer As String
      Public Property ForeignKeys As List(Of ForeignKey)
      Public Property Children As Child
      Public Property Indices As New List(Of String())

      ''' <summary>
      ''' Linked collection whose documents go with a deleted row; Fields maps the row's columns
      ''' to the linked documents' fields.
      ''' </summary>
      Public Class ForeignKey
        Public Property Collection As String
        Public Property Fields As Dictionary(Of String, String)
      End Class

      ''' <summary>
      ''' Child rows stored as an array in Field of their parent document.
      ''' </summary>
      Public Class Child
        Public Property Field As String
        Public Property Fields As Dictionary(Of String, String)
        Public Property IdField As String
        Public Property Query As String()
      End Class
    End Class

    ''' <summary>
    ''' A query whose rows (with _RID) refresh Fields of existing documents in Collection.
    ''' </summary>
    Public Class Denormalizer
      Public Property Collection As String
      Public Property Query As String()
      Public Property Fields As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' A document of the "surveys" collection, as far as the import reads it.
    ''' </summary>
    <MongoDB.Bson.Serialization.Attributes.BsonIgnoreExtraElements>
    Public Class Survey
      Public Property _id As String
      Public Property [type] As Integer
      Public Property code As String
      Public Property [date] As Date
      Public Property client As String
      Public Property parent_id As String
      Public Property rules As Rule() = {}
      Public Property details As Detail()

      <MongoDB.Bson.Serialization.Attributes.BsonIgnoreExtraElements>
      Public Class Rule
        Public Property code As String
        Public Property value As Object
      End Class

      <MongoDB.Bson.Serialization.Attributes.BsonIgnoreExtraElements>
      Public Class Detail
        Public Property producedQty As Double
        Public Property wrongQty As Double
      End Class
    End Class
  End Class
End Namespace
