' Stand-in for PrintTicket.Printer of the maker's ticket-printing library: it builds the ticket as
' ESC/POS bytes for an 80 mm receipt printer. The printer is a device, so PrintDocument hands the job
' to a file (see there).
Imports System.Configuration
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports PrintTicket.Enums

Public Class Printer

    Private ReadOnly _printerName As String
    Private ReadOnly _encoding As Encoding
    Private ReadOnly _buffer As New MemoryStream()
    ' Characters a line holds in the current font: 48 in font A (12 dots), 64 in fonts B and C (9 dots).
    Private _columnas As Integer = 48

    ' ESC t code of the printer's character table for each code page.
    Private Shared ReadOnly TablasCaracteres As New Dictionary(Of Integer, Byte) From {{437, 0}, {850, 2}, {860, 3}, {863, 4}, {865, 5}, {1252, 16}, {858, 19}}

    Public Sub New(printerName As String, codePage As String)
        _printerName = printerName
        _encoding = Encoding.GetEncoding(codePage)
        ' ESC @ resets the printer, ESC t selects the character table of the code page.
        Escribir(&H1B, &H40, &H1B, &H74, TablasCaracteres(_encoding.CodePage))
    End Sub

    Public Sub AlignLeft()
        Escribir(&H1B, &H61, 0)
    End Sub

    Public Sub AlignCenter()
        Escribir(&H1B, &H61, 1)
    End Sub

    Public Sub FontA(text As String)
        Fuente(0)
        Linea(text)
    End Sub

    Public Sub FontB(text As String)
        Fuente(1)
        Linea(text)
    End Sub

    Public Sub FontC(text As String)
        Fuente(2)
        Linea(text)
    End Sub

    Public Sub FontBoldA(text As String)
        Escribir(&H1B, &H45, 1)
        FontA(text)
        Escribir(&H1B, &H45, 0)
    End Sub

    Public Sub TwoColsFontA(left As String, right As String)
        Fuente(0)
        Linea(Columnas(left, right))
    End Sub

    Public Sub TwoColsFontB(left As String, right As String)
        Fuente(1)
        Linea(Columnas(left, right))
    End Sub

    Public Sub TwoColsFontC(left As String, right As String)
        Fuente(2)
        Linea(Columnas(left, right))
    End Sub

    ''' <summary>
    ''' col1 after col1Spaces spaces, col2 after col2Spaces more, col3 flush with the line's end.
    ''' </summary>
    Public Sub ThreeColsFontC(col1Spaces As Integer, col2Spaces As Integer, col1 As String, col2 As String, col3 As String)
        Fuente(2)
        Linea(Columnas(Space(col1Spaces) & col1 & Space(col2Spaces) & col2, col3))
    End Sub

    ''' <summary>
    ''' As ThreeColsFontC, with col3 starting at column col3Start (0-based) and col4 flush with the line's end.
    ''' </summary>
    Public Sub FourColsFontC(col1Spaces As Integer, col2Spaces As Integer, col3Start As Integer, col1 As String, col2 As String, col3 As String, col4 As String)
        Fuente(2)
        Dim inicio As String = Space(col1Spaces) & col1 & Space(col2Spaces) & col2
        Linea(Columnas(inicio & Space(Math.Max(1, col3Start - inicio.Length)) & col3, col4))
    End Sub

    ''' <summary>
    ''' A full line of the character in the current font.
    ''' </summary>
    Public Sub Separator(character As String)
        Linea(New String(character(0), _columnas))
    End Sub

    Public Sub NewLine()
        Escribir(&HA)
    End Sub

    Public Sub NewLines(lines As Integer)
        ' ESC d n: print and feed n lines.
        Escribir(&H1B, &H64, CByte(lines))
    End Sub

    ''' <summary>
    ''' The bitmap as a raster image (GS v 0), one bit a dot: opaque dark pixels print.
    ''' </summary>
    Public Sub Image(imagen As Bitmap)
        Dim anchoBytes As Integer = (imagen.Width + 7) \ 8
        Escribir(&H1D, &H76, &H30, 0, CByte(anchoBytes Mod 256), CByte(anchoBytes \ 256), CByte(imagen.Height Mod 256), CByte(imagen.Height \ 256))
        Dim fila(anchoBytes - 1) As Byte
        For y As Integer = 0 To imagen.Height - 1
            Array.Clear(fila, 0, anchoBytes)
            For x As Integer = 0 To imagen.Width - 1
                Dim pixel As Color = imagen.GetPixel(x, y)
                If pixel.A >= 128 AndAlso pixel.GetBrightness() < 0.5 Then fila(x \ 8) = fila(x \ 8) Or CByte(&H80 >> (x Mod 8))
            Next
            _buffer.Write(fila, 0, anchoBytes)
        Next
    End Sub

    ''' <summary>
    ''' A CODE39 barcode (GS k 69) of the text, 2-dot modules (GS w) so a ticket number fits the paper.
    ''' </summary>
    Public Sub Code39(text As String, Optional position As Positions = Positions.NotPrint)
        Dim datos As Byte() = _encoding.GetBytes(text)
        Escribir(&H1D, &H48, position, &H1D, &H77, 2, &H1D, &H6B, 69, CByte(datos.Length))
        _buffer.Write(datos, 0, datos.Length)
    End Sub

    Public Sub FullPaperCut()
        Escribir(&H1D, &H56, 0)
    End Sub

    ''' <summary>
    ''' Sends the job: one file of ESC/POS bytes per job, in a folder named after the printer (a share
    ''' path such as \\host\printer gives host_printer) under the folder of the appSetting
    ''' PrintTicketOutputPath, by default PrintTicket in the system temp folder.
    ''' </summary>
    Public Sub PrintDocument()
        Dim raiz As String = ConfigurationManager.AppSettings("PrintTicketOutputPath")
        If String.IsNullOrEmpty(raiz) Then raiz = Path.Combine(Path.GetTempPath(), "PrintTicket")
        Dim separadores As Char() = Path.GetInvalidFileNameChars().Concat("\/:*?""<>|").ToArray()
        Dim carpeta As String = Path.Combine(raiz, String.Join("_", _printerName.Split(separadores, StringSplitOptions.RemoveEmptyEntries)))
        Directory.CreateDirectory(carpeta)
        File.WriteAllBytes(Path.Combine(carpeta, Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Guid.NewGuid().ToString("N") & ".prn"), _buffer.ToArray())
    End Sub

    Private Sub Fuente(n As Byte)
        ' ESC M n: font A, B or C.
        Escribir(&H1B, &H4D, n)
        _columnas = If(n = 0, 48, 64)
    End Sub

    Private Sub Linea(text As String)
        Dim datos As Byte() = _encoding.GetBytes(text & vbLf)
        _buffer.Write(datos, 0, datos.Length)
    End Sub

    Private Function Columnas(left As String, right As String) As String
        Return left & Space(Math.Max(1, _columnas - left.Length - right.Length)) & right
    End Function

    Private Sub Escribir(ParamArray datos As Byte())
        _buffer.Write(datos, 0, datos.Length)
    End Sub

End Class
