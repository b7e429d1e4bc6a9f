Imports System.Globalization
Imports System.Threading

''' <summary>Runs each test under es-MX, as the capture programs do.</summary>
Public MustInherit Class ConCultura
    Protected ReadOnly comunes As New Comunes()

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-MX")
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("es-MX")
    End Sub
End Class
