' Ejemplo: un formulario que aloja la caja Fecha con su calendario, un botón al que pasar el foco y una
' etiqueta que muestra lo que la caja devuelve al dejarla.
Public Class Ejemplo
    Inherits Form

    Dim WithEvents caja As New Fecha()
    Dim calendario As New MonthCalendar()
    Dim boton As New Button()
    Dim etiqueta As New Label()

    Public Sub New()
        Me.Text = "Fecha"
        Me.ClientSize = New Size(300, 280)
        caja.Location = New Point(10, 10)
        boton.Location = New Point(130, 8)
        boton.Text = "Salir"
        etiqueta.Location = New Point(10, 200)
        etiqueta.AutoSize = True
        calendario.Visible = False
        ' Con la letra de 8,25 puntos de Mono el calendario no dibuja los días; con 8 puntos, sí.
        calendario.Font = New Font(calendario.Font.FontFamily, 8)
        Me.Controls.AddRange(New Control() {calendario, caja, boton, etiqueta})
        caja.AsignaCalendario(calendario)
    End Sub

    Private Sub caja_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles caja.Validated
        etiqueta.Text = "Mensaje: " & caja.Mensaje & vbCrLf & "FechaCadena: " & caja.FechaCadena & vbCrLf & "FechaANSI: " & caja.FechaANSI
    End Sub

    Public Shared Sub Main()
        Application.Run(New Ejemplo())
    End Sub
End Class
