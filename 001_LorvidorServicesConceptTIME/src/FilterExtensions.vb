''' <summary>
''' Eq with a field name and a value of any type, the form that Main calls.
''' </summary>
Public Module FilterExtensions
  <Runtime.CompilerServices.Extension>
  Public Function Eq(builder As FilterDefinitionBuilder(Of BsonDocument), field As String, value As Object) As FilterDefinition(Of BsonDocument)
    Return New BsonDocument(field, BsonValue.Create(value))
  End Function
End Module
