<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Pruebas de la caja Fecha sobre un formulario visible, con su calendario y un botón al que pasar el foco.
Public Class PruebasFecha
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so each test gets its own form,
    ''' box, button and calendar, and Dispose closes that form afterwards.
    ''' </summary>
    ReadOnly ventana As New Form()
    ReadOnly caja As New Fecha()
    ReadOnly boton As New Button()
    ReadOnly calendario As New MonthCalendar()

    Public Sub New()
        caja.Top = 30
        calendario.Visible = False
        ventana.Controls.AddRange(New Control() {caja, boton, calendario})
        ' The form must be shown so that the controls have handles and can take focus. DoEvents
        ' then handles the pending messages, so the box really holds the focus before any test
        ' runs.
        ventana.Show()
        caja.Focus()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ventana.Dispose()
    End Sub

    ' Entrega cada carácter a la caja como WM_CHAR, por su propio manejo de teclas.
    Private Sub Teclea(ByVal texto As String)
        ' TextBox's WndProc is protected, so it is reached through reflection. Invoking it on the
        ' box still dispatches to the box's own override, and the message skips the queue, so no
        ' DoEvents is needed between keys.
        Dim procedimiento = GetType(TextBox).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each letra As Char In texto
            procedimiento.Invoke(caja, New Object() {Message.Create(caja.Handle, &H102, New IntPtr(AscW(letra)), IntPtr.Zero)})
        Next
    End Sub

    ' Pasa el foco al botón, para que la caja compruebe la fecha al dejarla.
    Private Sub SalDeLaCaja()
        boton.Focus()
        ' Without DoEvents the box's leave and validation events would not have run by the time
        ' the test asserts.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub TeclearUnaFechaAñadeElSeparadorYTragaLasLetras()
        ' The digits 25, 12 and 2026 each get a separator after the day and the month, and the "x"
        ' leaves no trace.
        Teclea("25x122026")
        Assert.Equal("25/12/2026", caja.Text)
    End Sub

    <Fact>
    Public Sub LaMascaraSeBorraAntesDelPrimerDigitoYElRetrocesoNoAñadeSeparador()
        caja.ResetText()
        ' ResetText fills the box with the mask, as the later tests show, so the caret is moved
        ' past it to check that the first digit clears it.
        caja.SelectionStart = caja.TextLength
        Teclea("2512")
        Assert.Equal("25/12", caja.Text)
        Teclea(ControlChars.Back)
        Assert.Equal("25/1", caja.Text)
    End Sub

    <Fact>
    Public Sub ElAsteriscoEscribeHoyHastaLaSiguienteTecla()
        Teclea("*")
        Assert.Equal(Today.ToString("dd/MM/yyyy"), caja.Text)
        Assert.Equal("Fecha de hoy", caja.Mensaje)
        Teclea("x")
        Assert.Equal("0", caja.Mensaje)
    End Sub

    <Fact>
    Public Sub LaCAbreElCalendarioBajoLaCajaYElDiaElegidoVuelveALaCaja()
        caja.Separador = "-"
        caja.AsignaCalendario(calendario)
        Teclea("25122026c")
        Assert.True(calendario.Visible)
        Assert.Equal(caja.Bottom, calendario.Top)
        Assert.Equal(caja.Left, calendario.Left)
        Assert.Equal(New Date(2026, 12, 25), calendario.SelectionStart)
        calendario.SetDate(New Date(2026, 3, 4))
        Assert.Equal("04-03-2026", caja.Text)
        caja.Focus()
        Application.DoEvents()
        Assert.False(calendario.Visible)
    End Sub

    <Fact>
    Public Sub SinCalendarioLaCSeTraga()
        Teclea("c")
        Assert.Equal("", caja.Text)
        Assert.False(calendario.Visible)
    End Sub

    <Fact>
    Public Sub AlSalirUnaFechaValidaSeQuedaConElSeparadorElegido()
        ' Typing "*" first leaves the message at "Fecha de hoy", so the later check for "0" proves
        ' that leaving the box resets it.
        Teclea("*")
        caja.Text = "25/12/2026"
        caja.Separador = "-"
        SalDeLaCaja()
        Assert.Equal("25-12-2026", caja.Text)
        Assert.Equal("0", caja.Mensaje)
    End Sub

    <Fact>
    Public Sub AlSalirUnaFechaNoValidaDaLaMascaraYUnaCajaVaciaTambienPeroSinMensaje()
        ' February 2026 has only 28 days, so day 31 cannot pass validation.
        Teclea("31022026")
        SalDeLaCaja()
        Assert.Equal("  /  /    ", caja.Text)
        Assert.Equal("Fecha no valida", caja.Mensaje)
        caja.Focus()
        caja.Text = ""
        SalDeLaCaja()
        Assert.Equal("  /  /    ", caja.Text)
        Assert.Equal("0", caja.Mensaje)
    End Sub

    <Fact>
    Public Sub OtroSeparadorSirveAlTeclearEnLaMascaraEnHoyYEnFechaDate()
        caja.Separador = "-"
        Teclea("25122026")
        Assert.Equal("25-12-2026", caja.Text)
        Assert.Equal(New Date(2026, 12, 25), caja.FechaDate)
        caja.FechaDate = New Date(2026, 3, 4)
        Assert.Equal("04-03-2026", caja.Text)
        caja.ResetText()
        Assert.Equal("  -  -    ", caja.Text)
        Teclea("*")
        Assert.Equal(Today.ToString("dd-MM-yyyy"), caja.Text)
        ' An empty separator falls back to "/".
        caja.Separador = ""
        caja.ResetText()
        Assert.Equal("  /  /    ", caja.Text)
    End Sub

    <Fact>
    Public Sub LaFechaSeLeeComoCadenaANSIYDate()
        ' Six digits give a two-digit year, which the box reads as 2026.
        Teclea("251226")
        Assert.Equal("20261225 00:00:00", caja.FechaANSI)
        caja.FechaDate = New Date(2026, 12, 25)
        Assert.Equal("25/12/2026", caja.Text)
        Assert.Equal("25/12/2026", caja.FechaCadena)
        Assert.Equal("20261225 00:00:00", caja.FechaANSI)
        Assert.Equal(New Date(2026, 12, 25), caja.FechaDate)
        caja.Text = "31/02/2026"
        Assert.Equal("", caja.FechaCadena)
        Assert.Equal("", caja.FechaANSI)
        ' An invalid text reads back as 1 January 1900 instead of raising an error.
        Assert.Equal(New Date(1900, 1, 1), caja.FechaDate)
    End Sub

    <Fact>
    Public Sub RefreshNormalizaUnaFechaYPoneLaMascaraEnLaQueNoLoEs()
        caja.Text = "25/12/2026"
        caja.Separador = "-"
        caja.Refresh()
        Assert.Equal("25-12-2026", caja.Text)
        ' Refresh on an invalid date restores the mask and sets the message to "0". Leaving the
        ' box in the same state gives "Fecha no valida" instead.
        Teclea("*")
        caja.Text = "31/02/2026"
        caja.Refresh()
        Assert.Equal("  -  -    ", caja.Text)
        Assert.Equal("0", caja.Mensaje)
    End Sub

End Class
