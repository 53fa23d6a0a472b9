''' <summary>
''' The Windows service: its start and stop drive Main.
''' </summary>
Public Class Service
  Inherits ServiceBase

  Public Shared Sub Main()
    ServiceBase.Run(New Service())
  End Sub

  Protected Overrides Sub OnStart(args As String())
    Global.Lorvidor.Services.ConceptTIME.Main.Start()
  End Sub

  Protected Overrides Sub OnStop()
    Global.Lorvidor.Services.ConceptTIME.Main.Stop()
  End Sub
End Class
