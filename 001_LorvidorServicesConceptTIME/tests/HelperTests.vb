Public Class HelperTests
  <Fact>
  Public Sub ReplaceFirmRenamesOnlyTheFirmTables()
    Dim _helper As New Helper(String.Empty, Nothing)
    Assert.Equal("SELECT CMFAS FROM B02_NIC_CAM NIC INNER JOIN [B02_ORD_CAM] IDF ON NIC.NIRIF = IDF.CMRIF WHERE SRAZI = 'A01' AND XA01_ID = 1",
                 _helper.ReplaceFirm("SELECT CMFAS FROM A01_NIC_CAM NIC INNER JOIN [A01_ORD_CAM] IDF ON NIC.NIRIF = IDF.CMRIF WHERE SRAZI = 'A01' AND XA01_ID = 1", "A01", "B02"))
  End Sub
End Class
