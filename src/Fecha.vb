' A TextBox subclass for typing a day-month-year date with a configurable separator. KeyPress
' filters keys, inserts the separator automatically, fills in today's date on "*" and opens an
' attached MonthCalendar on "c". TextChanged, Refresh and Validated turn any non-digit in a
' parseable date into the separator, and Validated also puts back a blank mask and records a
' message for unparseable text. The calendar must be attached through AsignaCalendario before "c"
' opens it, and a picked day is written back through its DateChanged handler. The read-only
' properties and FechaDate expose the parsed value.
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class Fecha
    Inherits System.Windows.Forms.TextBox
    ''' <summary>
    ''' Blank mask shown when there is no date: two spaces, separator, two spaces, separator, four
    ''' spaces, which is ten characters with "/".
    ''' </summary>
    Dim strMascara As String
    Dim strPermitidos As String
    Dim strSeparador As String
    ''' <summary>
    ''' "0" means no message; otherwise it holds the text set by "*" or by a failed validation, and
    ''' Mensaje exposes it.
    ''' </summary>
    Dim strMensaje As String
    ''' <summary>
    ''' Set only by AsignaCalendario and checked before "c" opens the calendar.
    ''' </summary>
    Dim utilizaCalendario As Boolean

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Only digits, "*", backspace and enter reach the text. Every other key is swallowed.
        strPermitidos = "0123456789*" & ControlChars.Back & ControlChars.Cr
        strSeparador = "/"
        strMensaje = "0"
        strMascara = ""
        utilizaCalendario = False
        Me.BorderStyle = BorderStyle.FixedSingle
        ' Ten characters fit dd/mm/yyyy and the mask.
        Me.MaxLength = 10
        CrearMascara(strSeparador)
    End Sub

    Public Overrides Sub Refresh()
        MyBase.Refresh()
        ' For a parseable date, each non-digit that is not the separator is replaced throughout,
        ' so "12-05-2020" becomes "12/05/2020"; any other text is reset to the mask.
        If IsDate(Me.Text) Then
            For a As Integer = 0 To Me.Text.Length - 1
                If Not IsNumeric(Me.Text.Substring(a, 1)) Then
                    If Me.Text.Substring(a, 1) <> strSeparador Then
                        Me.Text = Me.Text.Replace(Me.Text.Substring(a, 1), strSeparador)
                    End If
                End If
            Next
        Else
            Me.ResetText()
        End If
    End Sub

    Private Sub Fecha_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Cleared on every key so an earlier "Fecha de hoy" or error does not linger.
        strMensaje = "0"
        If InStr(strPermitidos, e.KeyChar) = 0 Then
            ' A lowercase "c" opens the attached calendar below the box, starting at the current
            ' date, or at 01/01/1900 when the text is not a date. The box keeps its text until a day
            ' is picked.
            If e.KeyChar = "c"c And utilizaCalendario Then
                MiCalendario.Top = Me.Top + Me.Height
                MiCalendario.Left = Me.Left
                ' The handler is detached while the start date is set, so SetDate does not write
                ' that date back into the box; it is reattached for the user's pick.
                RemoveHandler MiCalendario.DateChanged, AddressOf MiCalendario_DateChanged
                MiCalendario.SetDate(Me.FechaDate)
                AddHandler MiCalendario.DateChanged, AddressOf MiCalendario_DateChanged
                MiCalendario.Visible = True
                MiCalendario.Focus()

            End If
            ' Also swallows "c", so the letter never reaches the text.
            e.Handled = True
        Else
            ' Typing into the mask starts from an empty box rather than after the mask's spaces.
            If Me.Text = strMascara Then Me.Text = ""
            If e.KeyChar = "*"c Then
                ' Today's short date in the current culture, with "/" then swapped for the
                ' separator.
                Me.Text = Now.ToShortDateString
                Me.Text = Me.Text.Replace("/", strSeparador)
                Me.SelectionStart = Me.Text.Length
                strMensaje = "Fecha de hoy"
                e.Handled = True
            End If
            ' After two or five characters the separator is added before the typed digit lands, so
            ' "12" becomes "12/" and then the next digit. Backspace is excluded so deleting does
            ' not add it back, and Enter because it types no digit.
            If Not e.KeyChar = ControlChars.Back And Not e.KeyChar = ControlChars.Cr And (Me.Text.Length = 2 Or Me.Text.Length = 5) Then Me.AppendText(strSeparador)
        End If
    End Sub

    Private Sub Fecha_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated
        ' Cases: a parseable date is normalised with message "0"; empty text or the mask itself
        ' leaves the mask and "0"; any other text, such as "31/02/2020", becomes the mask with
        ' "Fecha no valida".
        If IsDate(Me.Text) Then
            For a As Integer = 0 To Me.Text.Length - 1
                If Not IsNumeric(Me.Text.Substring(a, 1)) Then
                    If Me.Text.Substring(a, 1) <> strSeparador Then
                        Me.Text = Me.Text.Replace(Me.Text.Substring(a, 1), strSeparador)
                    End If
                End If
            Next
            strMensaje = "0"
        Else
            If Me.Text = "" Then
                Me.Text = strMascara
                strMensaje = "0"
            Else
                If Not Me.Text = strMascara Then
                    Me.Text = strMascara
                    strMensaje = "Fecha no valida"
                Else
                    If Me.Text = strMascara Then
                        strMensaje = "0"
                    Else
                        strMensaje = "Fecha no valida"
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub Fecha_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' Assigning Text here raises TextChanged again, but each nested call only meets characters
        ' not yet replaced, so the recursion ends.
        If IsDate(Me.Text) Then
            For a As Integer = 0 To Me.Text.Length - 1
                If Not IsNumeric(Me.Text.Substring(a, 1)) Then
                    If Me.Text.Substring(a, 1) <> strSeparador Then
                        Me.Text = Me.Text.Replace(Me.Text.Substring(a, 1), strSeparador)
                    End If
                End If
            Next
        End If
    End Sub

    Public Overrides Sub ResetText()
        ' Resetting shows the mask instead of an empty box.
        Me.Text = strMascara
        strMensaje = "0"
    End Sub

    Private Sub CrearMascara(ByVal value As String)
        ' Built from the current separator; the Separador setter calls this so the mask follows
        ' separator changes.
        strMascara = "  " & strSeparador & "  " & strSeparador & "    "
    End Sub

    Public Sub AsignaCalendario(ByRef Calendario As MonthCalendar)
        MiCalendario = Calendario
        utilizaCalendario = True
    End Sub

    Private Sub Fecha_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Focus coming back to the box, for example after a day is picked, hides the calendar and
        ' selects all text so the next keys replace it.
        MiCalendario.Visible = False
        Me.SelectionStart = 0
        Me.SelectionLength = Me.Text.Length
    End Sub

    Private Sub MiCalendario_DateChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DateRangeEventArgs) Handles MiCalendario.DateChanged
        ' The picked date becomes its short-date string, and "/" is then swapped for the
        ' separator.
        Me.Text = e.Start
        Me.Text = Me.Text.Replace("/", strSeparador)
    End Sub

    <Description("Permite definir el separador de fechas")> _
    <Category("Control de Fecha")> _
    <DefaultValue("/")> _
    Property Separador() As String
        Get
            Return strSeparador
        End Get
        Set(ByVal Value As String)
            ' An empty separator falls back to "/".
            If Value = "" Then
                strSeparador = "/"
            Else
                strSeparador = Value
            End If
            CrearMascara(strSeparador)
        End Set
    End Property
    <Category("Control de Fecha")> _
    <Description("Devuelve un Mensaje que depende de la accion realizada en el control")> _
    <DefaultValue("")> _
    Public ReadOnly Property Mensaje() As String
        Get
            Return strMensaje
        End Get
    End Property
    <Category("Control de Fecha")> _
    <Description("Devuelve el valor de fecha en formato de cadena")> _
    <DefaultValue("")> _
    Public ReadOnly Property FechaCadena() As String
        Get
            If IsDate(Me.Text) Then
                ' Reformatted in the culture's own short-date form, so the result uses the
                ' culture's separator rather than strSeparador.
                Return CDate(Me.Text).ToShortDateString
            Else
                Return ""
            End If
        End Get
    End Property
    <Category("Control de Fecha")> _
    <Description("Devuelve el valor de fecha en formato de cadena estándar")> _
    <DefaultValue("")> _
    Public ReadOnly Property FechaANSI() As String
        Get
            If IsDate(Me.Text) Then
                ' The date read from the text gives "yyyymmdd 00:00:00", which sorts as text.
                Return CDate(Me.Text).ToString("yyyyMMdd") & " 00:00:00"
            Else
                Return ""
            End If
        End Get
    End Property
    <Category("Control de Fecha")> _
    <Description("Devuelve el valor de fecha en formato de DateTime")> _
    <DefaultValue("01/01/1900")> _
    Public Property FechaDate() As Date
        Get
            If IsDate(Me.Text) Then
                Return CDate(Me.Text)
            Else
                ' Unparseable text reads as 1 January 1900, which is also where the calendar
                ' starts.
                Return CDate("01/01/1900")
            End If
        End Get
        Set(ByVal Value As Date)
            ' The short-date string goes through TextChanged, which turns its non-digits into the
            ' separator.
            Me.Text = Value.ToShortDateString
        End Set
    End Property
End Class
