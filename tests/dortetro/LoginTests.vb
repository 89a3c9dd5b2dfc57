Imports tecladoNumericoIntermec

Public Class LoginTests
    <Fact>
    Public Sub StartQueuesInicioAppChoosesTheNormalServiceSetsTheNumericKeypadAndShowsLogin()
        Terminal.Run(Sub()
                         CN50KeyboardPlane.KeyBoardPlane = CN50KeyboardPlane.KeyBoardPlanes.Normal
                         Dim inicio As frmInicio = frmInicio.GetInstance
                         inicio.Show()

                         Assert.True(inicio.Visible)
                         Assert.Equal("TRANSPORTES EJEMPLO", Terminal.Find(Of Control)(inicio, "senseHeaderCtrl").Text)
                         Assert.Single(Terminal.Outbox("inicio_app"))
                         Assert.Contains("&imei=352000000000001&", CStr(Terminal.Outbox("inicio_app")(0)("variables")))
                         Assert.Equal(Url, serviceUrl)
                         Assert.Equal(CN50KeyboardPlane.KeyBoardPlanes.SP1, CN50KeyboardPlane.GetCurrentPlane())
                     End Sub)
    End Sub
End Class
