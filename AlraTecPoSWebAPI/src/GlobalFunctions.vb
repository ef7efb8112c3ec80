Imports System.Data.Entity
Imports System.Globalization
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Mvc
Imports AlraTec.PoS.ClassLibrary
Imports AlraTec.PoS.WebAPI.Models
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.OAuth
Imports SKIA.FuncionesComunes.v14.Texto


''' <summary>
''' Shared helpers for the API. CreateToken issues the tokens that ValidateToken checks on each
''' report call, and MexicoTime is the clock behind token days and default report ranges.
''' NumeroConLetras spells the integer part of an amount in Spanish words and GetCentavos gives its
''' cents as NN/100 M.N. The rest cover null handling, date text formats, lot numbers and tags, age,
''' error bodies and logging.
''' </summary>
Public Class GlobalFunctions
    ''' <summary>
    ''' Obtiene la versión del ensamblado
    ''' </summary>
    Public Shared Function VersionAssembly() As String
        ' Rebuilds a date and time from the version numbers. Build is taken as days after the base
        ' date below, and Revision as two-second units after midnight. A Revision of 3600
        ' therefore gives 7200 seconds, shown as ".0200".
        Dim objAssembly As System.Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim dteBuild As New Date(2000, 1, 1)
        dteBuild = dteBuild.AddDays(objAssembly.Build)
        dteBuild = dteBuild.AddSeconds(objAssembly.Revision * 2)
        Return dteBuild.ToString("yyMMdd.HHmm")
    End Function
    ''' <summary>
    ''' Creates a token for API validation
    ''' </summary>
    ''' <param name="idUsuario"></param>
    ''' <param name="usuario"></param>
    ''' <param name="IP"></param>
    ''' <returns></returns>
    Public Shared Function CreateToken(idUsuario As Integer, usuario As String, IP As String) As String
        ' The plain text is the Mexico-time issue stamp, user id, user name and client IP joined
        ' by '-', which ValidateToken splits back by position. After encryption, '/', '\' and '*'
        ' are swapped for '{', '-' and ','. This keeps those characters out of the token's route
        ' segment.
        Dim _fecha As DateTime = MexicoTime(Now)
        Dim _token As String = _fecha.ToString("yyyyMMddHHmmss") & "-" & idUsuario & "-" & usuario & "-" & IP
        Dim encrypt As String = SKIA.FuncionesComunes.v14.Crypto.Encrypt(_token)
        encrypt = encrypt.Replace("/", "{")
        encrypt = encrypt.Replace("\", "-")
        encrypt = encrypt.Replace("*", ",")
        Return encrypt
    End Function
    ''' <summary>
    ''' Validates the token received from a Web API call
    ''' </summary>
    ''' <param name="token">The FULL token</param>
    ''' <returns></returns>
    Public Shared Function ValidateToken(token As String, Optional validarIP As Boolean = True, Optional IP As String = "") As Models.TokenModel
        Dim _decrypt As String
        Dim t As New TokenModel
        Try
            ' Undoes CreateToken's character swaps before decrypting. Any failure while decrypting
            ' or splitting lands in the Catch and yields Valido False.
            token = token.Replace("{", "/")
            token = token.Replace("-", "\")
            token = token.Replace(",", "*")
            _decrypt = SKIA.FuncionesComunes.v14.Crypto.Decrypt(token)
            t.FechaTxt = _decrypt.Split("-"c)(0)
            ' If the stamp does not parse, Fecha keeps its default value, so the same-day check
            ' below fails.
            Date.TryParseExact(t.FechaTxt, "yyyyMMddHHmmss", New System.Globalization.CultureInfo("es-MX"), System.Globalization.DateTimeStyles.None, t.Fecha)
            t.FechaTxt = FechaHoraMayusculasMinusculas(t.Fecha)
            ' Fields are read by position after splitting on '-': 1 is the user id, 2 the user
            ' name, 3 the IP. This works only while the layout written by CreateToken is kept.
            t.IdUsuario = _decrypt.Split("-"c)(1)
            t.Usuario = _decrypt.Split("-"c)(2)
            t.IP = _decrypt.Split("-"c)(3)
            ' A token is valid only on its calendar day of issue in Mexico time, so one issued at
            ' 23:50 stops validating ten minutes later at midnight. With validarIP True, the
            ' embedded IP must equal the caller's address exactly. Log passes False to read the
            ' fields without the IP check.
            If t.Fecha.ToString("yyyyMMdd") = MexicoTime(Now).ToString("yyyyMMdd") Then
                If validarIP Then
                    If t.IP = IP Then t.Valido = True Else t.Valido = False
                Else
                    t.Valido = True
                End If
            Else
                t.Valido = False
            End If
        Catch ex As Exception
            t.Valido = False
        End Try
        Return t
    End Function

    ''' <summary>
    ''' A public token is the encrypted device UUID with the same character swaps as CreateToken.
    ''' ValidatePublicToken reverses the swaps, decrypts, and requires an exact match with the UUID
    ''' supplied, with no date limit.
    ''' </summary>
    Public Shared Function CreatePublicToken(deviceUUID As String) As String
        Dim encrypt As String = SKIA.FuncionesComunes.v14.Crypto.Encrypt(deviceUUID)
        encrypt = encrypt.Replace("/", "{")
        encrypt = encrypt.Replace("\", "-")
        encrypt = encrypt.Replace("*", ",")
        Return encrypt
    End Function

    Public Shared Function ValidatePublicToken(deviceUUID As String, token As String) As Models.TokenModel
        Dim t As TokenModel = New TokenModel()
        t.Token = token
        Try
            token = token.Replace("{", "/")
            token = token.Replace("-", "\")
            token = token.Replace(",", "*")

            Dim txt As String = SKIA.FuncionesComunes.v14.Crypto.Decrypt(token)

            If txt <> deviceUUID Then
                t.Valido = False
            Else
                t.DeviceId = txt
                t.Valido = True
            End If
        Catch ex As Exception
            t.Valido = False
        End Try

        Return t
    End Function

    ''' <summary>
    ''' Spells the integer part of a numeric string in Spanish words, each followed by a space:
    ''' "2500000" gives "Dos Millones Quinientos Mil " and "100" gives "Cien ". Values above
    ''' 999,999,999 return an empty string. Fractional digits are parsed but left out of the result.
    ''' </summary>
    Public Shared Function NumeroConLetras(ByVal numero As String) As String
        'Variable que alojara la palabra segun la posicion de los digitos
        Dim sconverted As String = String.Empty

        'Convierto el numero a su respectiva forma decimal
        Dim isDecimal As String = "N"
        Dim sparte_entera As String = String.Empty
        Dim sparte_decimal As String = String.Empty

        'Chequeo si el numero que me pasaron es negativo 
        'si es correcto y chequeado no debe haber ceros a la izquierda *** IMPORTANTE ***
        If Mid(numero, 1, 1) = "-" Then
            'La variable numero de nuevo toma el resto de cadena
            numero = Mid(numero, 2, numero.ToString().Length() - 1)
            'Y agrego el prefijo MENOS
            sconverted = "menos "
        End If

        ' Strips leading zeros one at a time. If nothing remains, the text so far, including any
        ' "menos " prefix, is cleared, so an all-zero input gives an empty string.
        For i As Integer = 1 To numero.ToString().Length()
            If Mid(numero, 1, 1) = "0" Then
                numero = Trim(Mid(numero, 2, numero.ToString().Length()).ToString())
                If Trim(numero.ToString().Length()) = 0 Then
                    sconverted = ""
                End If
            Else
                Exit For
            End If
        Next

        'separo la parte entera de la parte decimal
        For j As Integer = 1 To Len(numero)
            'Capturo del numero el punto, eso quiere decir
            'que lo que leere despues seran los decimales
            If Mid(numero, j, 1) = "." Then
                ' Every character after the first '.' goes to the decimal part; a single decimal
                ' digit is padded, so ".5" becomes "50".
                isDecimal = "S"
            Else
                If isDecimal = "N" Then
                    'Si no detecte el punto voy formado la parte entera
                    sparte_entera += Mid(numero, j, 1)
                Else
                    'Si detecto el punto voy formando la parte decimal
                    sparte_decimal += Mid(numero, j, 1)
                End If
            End If
        Next

        'Capturo el paramatro centavos y si es necesario completo con un cero
        If Len(sparte_decimal) = 1 Then
            sparte_decimal += "0"
        End If

        'Reinicio la variable de control a sin decimales(N)
        isDecimal = "N"

        '******************* CONVERSION DE LA PARTE ENTERA **********************

        'Para cualquier numero de tres digitos debe cumplirse la siguente regla:
        ' si el numero es 1 el nombre de la raiz es "un", pero cuando la raiz es 
        ' compuesta es decir (101, 1001, ....) siempre debe terminar en "uno", ejemplo:
        '101 = ciento uno  1001 = mil uno
        ' se usara una variable de control para saber que estoy en el caso especial

        '****************************************************************************
        '*** Verifico si el numero a convertir esta dentro del rango de conversion **
        '******** (999,999,999) *********************

        If Val(numero) <= 999999999 Then
            'Desde la primera posicion (derecha a izquierda, hasta el final
            For k As Integer = Len(sparte_entera) To 1 Step -1

                'rango de posiciones, (costante real) al reves
                '(para facilidad de la comprension) del 1 a Len(sparte_entera)
                Dim posi As Integer = Len(sparte_entera) - (k - 1)

                ' k counts digit places from the right, so in each group of three k=3,6,9 are
                ' hundreds, 2,5,8 tens and 1,4,7 units; posi is the same digit's 1-based index
                ' from the left, for Mid. isDecimal is reused as a flag. "S" means the tens digit
                ' already produced a complete word (Diez to Quince, Veinte, Treinta and so on), so
                ' the units digit that follows is skipped.
                Select Case k
                    Case 3, 6, 9
                        'Primera posicion
                        Select Case Mid(sparte_entera, posi, 1)
                            Case "1"
                                'Estoy en las centenas
                                If (Mid(sparte_entera, posi + 1, 1) = "0") And (Mid(sparte_entera, posi + 2, 1) = "0") Then
                                    ' "Cien" is used only when both following digits are 0, as in
                                    ' 100; otherwise "Ciento", as in 105.
                                    sconverted += "Cien "
                                Else
                                    sconverted += "Ciento "
                                End If

                            Case "2"
                                sconverted += "Doscientos "
                            Case "3"
                                sconverted += "Trescientos "
                            Case "4"
                                sconverted += "Cuatrocientos "
                            Case "5"
                                sconverted += "Quinientos "
                            Case "6"
                                sconverted += "Seiscientos "
                            Case "7"
                                sconverted += "Setecientos "
                            Case "8"
                                sconverted += "Ochocientos "
                            Case "9"
                                sconverted += "Novecientos "
                        End Select
                    Case 2, 5, 8
                        'Segunda posicion
                        isDecimal = "N"
                        Select Case Mid(sparte_entera, posi, 1)
                            Case "1"
                                'Estoy en las decenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    isDecimal = "S"
                                    sconverted += "Diez "
                                End If

                                If Mid(sparte_entera, posi + 1, 1) = "1" Then
                                    isDecimal = "S"
                                    sconverted += "Once "
                                End If

                                If Mid(sparte_entera, posi + 1, 1) = "2" Then
                                    isDecimal = "S"
                                    sconverted += "Doce "
                                End If

                                If Mid(sparte_entera, posi + 1, 1) = "3" Then
                                    isDecimal = "S"
                                    sconverted += "Trece "
                                End If

                                If Mid(sparte_entera, posi + 1, 1) = "4" Then
                                    isDecimal = "S"
                                    sconverted += "Catorce "
                                End If

                                If Mid(sparte_entera, posi + 1, 1) = "5" Then
                                    isDecimal = "S"
                                    sconverted += "Quince "
                                End If

                                ' For 16 to 19, the prefix "Dieci" is left open and the units
                                ' digit is appended in lower case by way of ValidaUnidades, giving
                                ' "Dieciseis ". "Veinti" works the same way for 21 to 29.
                                If Mid(sparte_entera, posi + 1, 1) > "5" Then
                                    isDecimal = "N"
                                    sconverted += "Dieci"
                                End If
                            Case "2"
                                'Estoy en las veintenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Veinte "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Veinti"
                                    isDecimal = "N"
                                End If

                            Case "3"
                                'Estoy en las treintenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Treinta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Treinta y "
                                    isDecimal = "N"
                                End If

                            Case "4"
                                'Estoy en las cuarentenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Cuarenta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Cuarenta y "
                                    isDecimal = "N"
                                End If

                            Case "5"
                                'Estoy en las cincuentenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Cincuenta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Cincuenta y "
                                    isDecimal = "N"
                                End If

                            Case "6"
                                'Estoy en las sesentenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Sesenta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Sesenta y "
                                    isDecimal = "N"
                                End If

                            Case "7"
                                'Estoy en las setentenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Setenta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Setenta y "
                                    isDecimal = "N"
                                End If

                            Case "8"
                                'Estoy en las ochentenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Ochenta "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Ochenta y "
                                    isDecimal = "N"
                                End If

                            Case "9"
                                'Estoy en las noventenas
                                If Mid(sparte_entera, posi + 1, 1) = "0" Then
                                    sconverted += "Noventa "
                                    isDecimal = "S"
                                Else
                                    sconverted += "Noventa y "
                                    isDecimal = "N"
                                End If
                        End Select
                    Case 1, 4, 7
                        'Tercera posicion
                        Select Case Mid(sparte_entera, posi, 1)
                            Case "1"
                                'Estoy en las unidades
                                If isDecimal = "N" Then
                                    ' In the last units place a 1 reads "uno", as in 101 → "Ciento
                                    ' Uno ". In the thousands and millions units places it reads
                                    ' "Un", so 1000 gives "Un Mil ".
                                    If k = 1 Then
                                        sconverted += IIf(ValidaUnidades(sconverted), "uno ", "Uno ")
                                    Else
                                        sconverted += "Un "
                                    End If
                                End If
                            Case "2"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "dos ", "Dos ")
                                End If

                            Case "3"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "tres ", "Tres ")
                                End If

                            Case "4"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "cuatro ", "Cuatro ")
                                End If

                            Case "5"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "cinco ", "Cinco ")
                                End If

                            Case "6"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "seis ", "Seis ")
                                End If

                            Case "7"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "siete ", "Siete ")
                                End If

                            Case "8"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "ocho ", "Ocho ")
                                End If

                            Case "9"
                                If isDecimal = "N" Then
                                    sconverted += IIf(ValidaUnidades(sconverted), "nueve ", "Nueve ")
                                End If
                        End Select

                End Select


                ' "Mil " is always added for numbers of up to six digits. For seven or more digits
                ' it is added only when one of the three thousands digits is non-zero, so 1000000
                ' gives "Un Millón " and not "Un Millón Mil ".
                If k = 4 Then
                    'Caso especial para los miles
                    If (Len(sparte_entera) <= 6) OrElse ((Mid(sparte_entera, posi, 1) <> "0") Or (Mid(sparte_entera, posi - 1, 1) <> "0") Or (Mid(sparte_entera, posi - 2, 1) <> "0")) Then
                        sconverted += "Mil "
                    End If
                End If

                ' "Millón" is used only for a seven-digit number starting with 1; every other
                ' number that reaches this place gets "Millones".
                If k = 7 Then
                    'Caso especial para los millones
                    If (Len(sparte_entera) = 7) And (Mid(sparte_entera, 1, 1) = "1") Then
                        sconverted += "Millón "
                    Else
                        sconverted += "Millones "
                    End If
                End If


            Next
            ' Both branches return the same text; the cents are produced separately by
            ' GetCentavos.
            If sparte_decimal <> "" Then
                Return sconverted

            Else
                Return sconverted
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Gives the cents as two digits over 100 with the M.N. suffix. If the number's text parses as
    ''' an Int32, the result is "00/100 M.N.". Otherwise the fraction times 100 is rounded with
    ''' Math.Round's default to-even rule, so 12.345 gives 34.5, then 34, then "34/100 M.N.".
    ''' </summary>
    Public Shared Function GetCentavos(numero As Decimal) As String
        Dim n As String = numero
        Dim v As Integer = 0
        Dim ent As Boolean = Int32.TryParse(n, v)
        If ent Then
            Return "00/100 M.N."
        Else
            Return (System.Math.Round((numero - Math.Truncate(numero)) * 100, 0)).ToString().PadLeft(2, "0"c) & "/100 M.N."
        End If
    End Function

    ''' <summary>
    ''' Returns True when the last space-separated word so far contains "Dieci" or "Veinti", meaning
    ''' a tens prefix is waiting for its units digit. The caller then appends the units word in
    ''' lower case to join it: "Veinti" + "tres " gives "Veintitres ". Text ending in a space has an
    ''' empty last word, so the result is False.
    ''' </summary>
    Private Shared Function ValidaUnidades(palabras As String) As Boolean
        Dim l As Integer = 0
        Dim t As String() = palabras.Split(" ")
        l = t.Count()
        Dim u As String = t(l - 1)
        If (u.Contains("Dieci") Or u.Contains("Veinti")) = True Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Manejo de Valores Nulos"
    Public Shared Function EmptyIfNothing(txt As Object) As String
        If txt Is Nothing Then Return String.Empty Else Return txt.ToString()
    End Function

    Public Shared Function DBNullIfNothing(valor As Object) As Object
        If valor Is Nothing Then Return DBNull.Value Else Return valor
    End Function

    ''' <summary>
    ''' A non-null value is converted to Double by late binding, so it must be numeric or numeric
    ''' text, or the conversion throws.
    ''' </summary>
    Public Shared Function ZeroIfNothing(valor As Object) As Double
        If valor Is Nothing Then Return 0 Else Return valor
    End Function

    ''' <summary>
    ''' Emptiness is tested before trimming, so a string of spaces comes back as an empty string
    ''' rather than DBNull. Other values come back as trimmed text, not in their original type.
    ''' </summary>
    Public Shared Function DBNullIfNothingOrEmpty(valor As Object) As Object
        If valor Is Nothing Then Return DBNull.Value
        If valor.ToString() = "" Then Return DBNull.Value
        Return valor.ToString().Trim()
    End Function

    ''' <summary>
    ''' StrConv with vbProperCase capitalizes the first letter of each word; Nothing becomes an
    ''' empty string.
    ''' </summary>
    Public Shared Function ToProperCase(texto) As String
        Return StrConv(EmptyIfNothing(texto), vbProperCase)
    End Function

    ''' <summary>
    ''' Compares ignoring case and every space, so "Centro  Norte" equals "centronorte"; a null obj
    ''' gives False.
    ''' </summary>
    Public Shared Function ValorNoNuloIgualA(obj As Object, text As String) As Boolean
        Return obj IsNot Nothing AndAlso obj.ToString().ToLower().Replace(" ", "") = text.ToLower().Replace(" ", "")
    End Function

    ''' <summary>
    ''' True only when obj has at least one character that is not a space.
    ''' </summary>
    Public Shared Function ValorNoNuloOrEmpty(obj As Object) As Boolean
        Return (obj IsNot Nothing) AndAlso (obj.ToString().Replace(" ", "") <> String.Empty)
    End Function



#End Region

#Region "Manejo de Fecha y Horarios"

    ''' <summary>
    ''' Uses the current culture's formatting: "dd/", then the abbreviated month passed through
    ''' MayusculaPrimerLetra with periods removed, then "/yyyy". A null date gives an empty string.
    ''' The three functions that follow append " HH:mm", " HH:mm:ss" or the 12-hour " hh:mm tt".
    ''' </summary>
    Public Shared Function FechaMayusculasMinusculas(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Return Convert.ToDateTime(fecha).ToString("dd/") & MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("MMM")).Replace(".", "") & Convert.ToDateTime(fecha).ToString("/yyyy")
    End Function

    Public Shared Function FechaHoraMayusculasMinusculas(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Return Convert.ToDateTime(fecha).ToString("dd/") & MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("MMM")).Replace(".", "") & Convert.ToDateTime(fecha).ToString("/yyyy") & Convert.ToDateTime(fecha).ToString(" HH:mm")
    End Function

    Public Shared Function FechaHoraSegundosMayusculasMinusculas(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Return Convert.ToDateTime(fecha).ToString("dd/") & MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("MMM")).Replace(".", "") & Convert.ToDateTime(fecha).ToString("/yyyy") & Convert.ToDateTime(fecha).ToString(" HH:mm:ss")
    End Function

    Public Shared Function FechaHoraMayusculasMinusculas12H(fecha As Date?) As String
        If Not fecha.HasValue Then Return String.Empty
        Return Convert.ToDateTime(fecha).ToString("dd/") & MayusculaPrimerLetra(Convert.ToDateTime(fecha).ToString("MMM")).Replace(".", "") & Convert.ToDateTime(fecha).ToString("/yyyy") & Convert.ToDateTime(fecha).ToString(" hh:mm tt")
    End Function

    ''' <summary>
    ''' Months 1, 4, 8 and 12 are written as quoted English literals, so the letters are not read as
    ''' format codes. Every other month uses the current culture's abbreviation with its first
    ''' letter passed through MayusculaPrimerLetra.
    ''' </summary>
    Public Shared Function FechaMayusculasMinusculasIngles(fecha As Date) As String

        Select Case fecha.Month
            Case 1
                Return fecha.ToString("dd/'Jan'/yyyy").Replace(".", "")

            Case 4
                Return fecha.ToString("dd/'Apr'/yyyy").Replace(".", "")

            Case 8
                Return fecha.ToString("dd/'Aug'/yyyy").Replace(".", "")

            Case 12
                Return fecha.ToString("dd/'Dec'/yyyy").Replace(".", "")

            Case Else
                Return fecha.ToString("dd/") & MayusculaPrimerLetra(fecha.ToString("MMM")).Replace(".", "") & fecha.ToString("/yyyy")
        End Select
    End Function

    Public Shared Function FechaMayusculasMinusculasSinAño(fecha As Date) As String
        Return fecha.ToString("dd/") & MayusculaPrimerLetra(fecha.ToString("MMM")).Replace(".", "")
    End Function

    Public Shared Function DateToWebApp(fecha As Date) As String
        Return fecha.ToString("yyyyMMdd")
    End Function

    ''' <summary>
    ''' Expects "yyyyMMdd", the format DateToWebApp produces. Each piece is converted to Integer
    ''' implicitly, and shorter text makes Substring throw.
    ''' </summary>
    Public Shared Function DateFromWebApp(fechaTxt As String) As Date
        Return New Date(fechaTxt.Substring(0, 4), fechaTxt.Substring(4, 2), fechaTxt.Substring(6, 2))
    End Function

    Public Shared Function DateTimeToWebApp(fecha As Date) As String
        Return fecha.ToString("yyyyMMddHHmmss")
    End Function

    Public Shared Function DateTimeToWebAPI(fecha As Date) As String
        Return fecha.ToString("yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Expects the 14-character "yyyyMMddHHmmss" form that DateTimeToWebAPI and DateTimeToWebApp
    ''' produce.
    ''' </summary>
    Public Shared Function DateTimeFromWebAPI(fechaTxt As String) As Date
        Return New Date(fechaTxt.Substring(0, 4), fechaTxt.Substring(4, 2), fechaTxt.Substring(6, 2), fechaTxt.Substring(8, 2), fechaTxt.Substring(10, 2), fechaTxt.Substring(12, 2))
    End Function

    Public Shared Function DateTimeFromWebApp(fechaTxt As String) As Date?
        ' In VB, comparing a string to Nothing with = treats Nothing as "", so either test matches
        ' empty or null input, which returns a null Date?.
        If fechaTxt = "" Or fechaTxt = Nothing Then Return Nothing
        Return New Date(fechaTxt.Substring(0, 4), fechaTxt.Substring(4, 2), fechaTxt.Substring(6, 2), fechaTxt.Substring(8, 2), fechaTxt.Substring(10, 2), fechaTxt.Substring(12, 2))
    End Function

    ''' <summary>
    ''' Writes date and time joined by "T" with no fraction of a second and no UTC offset.
    ''' </summary>
    Public Shared Function FechaCFDI(fecha As Date) As String
        Return fecha.ToString("yyyy-MM-dd") & "T" & fecha.ToString("HH:mm:ss")
    End Function

    ''' <summary>
    ''' Conviert un texto fecha que provenga del rentaPlus a fecha de VB
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function ConvertToDate(fechaTxt As String) As Date
        ' las fechas son de tipo 20170422 que corresponde a año=2017, mes=04, dia=22
        Dim year As Integer = fechaTxt.Substring(0, 4)
        Dim month As Integer = fechaTxt.Substring(4, 2)
        Dim day As Integer = fechaTxt.Substring(6, 2)
        ' The substrings are converted to Integer implicitly; New Date throws for an invalid month
        ' or day.
        Dim fecha As New Date(year, month, day)

        Return fecha
    End Function

    Public Shared Function ConvertToDateHour(fechaTxt As String) As Date
        ' las fechas con hora son de tipo 20170422 0400AM que corresponde a año=2017, mes=04, dia=22 hora= 04 minutos= 00
        Dim year As Integer = fechaTxt.Substring(0, 4)
        Dim month As Integer = fechaTxt.Substring(4, 2)
        Dim day As Integer = fechaTxt.Substring(6, 2)
        ' The positions assume a 15-character "yyyyMMdd HHmmss" shape. Index 8 is skipped, hour is
        ' at 9–10, minutes at 11–12 and seconds at 13–14, all numeric, so a time part "043015"
        ' gives 04:30:15.
        Dim hour As Integer = fechaTxt.Substring(9, 2)
        Dim minutes As Integer = fechaTxt.Substring(11, 2)
        Dim seconds As Integer = fechaTxt.Substring(13, 2)
        Dim fecha As New Date(year, month, day, hour, minutes, seconds)

        Return fecha
    End Function

    Public Shared Function ConvertToHour(horaTxt As String) As Date
        ' las horas son de tipo 04:30 que corresponde a hora=04, minutos=30
        Dim hour As Integer = horaTxt.Split(":")(0)
        Dim minutes As Integer = horaTxt.Split(":")(1)
        ' Uses a fixed date so only the time of day matters; compare its results only with other
        ' values from this function.
        Dim fecha As New Date(2000, 1, 1, hour, minutes, 0)

        Return fecha
    End Function

    '----------------------------------------------------------------------------
    ' Calc First Date of Current Week
    '----------------------------------------------------------------------------
    Public Shared Function FirstDateOfWeek(ByVal year As Integer,
                                           ByVal weekOfYear As Integer) _
                           As Date
        ' Adds weekOfYear−1 weeks to January 1, then steps back to Monday. (DayOfWeek + 6) Mod 7
        ' is the number of days since Monday: 6 for Sunday, 0 for Monday. Week 1 therefore starts
        ' on the Monday on or before January 1, possibly in the previous year.
        Dim startOfYear As Date = New DateTime(year, 1, 1)
        Dim targetDay As Date =
            DateAdd(DateInterval.WeekOfYear, weekOfYear - 1, startOfYear)

        FirstDateOfWeek = _
            DateAdd(DateInterval.Day, -((CInt(targetDay.DayOfWeek) + 6) Mod 7),
                    targetDay)
    End Function

    '----------------------------------------------------------------------------
    ' Calc Last Date of Current Week
    '----------------------------------------------------------------------------
    Public Shared Function LastDateOfWeek(ByVal year As Integer, ByVal weekOfYear As Integer) As Date
        Dim startOfYear As Date = New DateTime(year, 1, 1)
        Dim targetDay As Date = DateAdd(DateInterval.WeekOfYear, weekOfYear, startOfYear)
        ' Finds the Monday that starts week weekOfYear + 1 the same way and subtracts one day,
        ' giving the Sunday that ends the requested week.
        Return DateAdd(DateInterval.Day, -((CInt(targetDay.DayOfWeek) + 6) Mod 7), targetDay).AddDays(-1.0#)
    End Function

    Public Shared Function WeekNumber(fecha As DateTime) As Integer
        Dim currentCulture As CultureInfo = CultureInfo.CurrentCulture
        ' With FirstFullWeek and Monday as first day, days before the first full Monday-to-Sunday
        ' week count as the last week of the previous year. This numbering can differ from
        ' FirstDateOfWeek, which counts the week containing January 1 as week 1.
        Return currentCulture.Calendar.GetWeekOfYear(fecha, CalendarWeekRule.FirstFullWeek, DayOfWeek.Monday)
    End Function

#End Region

#Region "TimeZoneInfo"
    Public Shared Function MexicoTime(fecha As DateTime) As Date
        ' Converts from the value's Kind (local for Now) to the Windows zone "Central Standard
        ' Time (Mexico)", which throws if the zone is not installed. If the input has hour 0 and
        ' the converted value is exactly 23:00:00, the input is returned unchanged, so a date-only
        ' value keeps its own day instead of moving to the previous evening.
        Dim tz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)")
        Dim fmx = TimeZoneInfo.ConvertTime(fecha, tz)
        If fmx.Hour = 23 And fmx.Minute = 0 And fmx.Second = 0 Then
            If fecha.Hour = 0 And fmx.Minute = 0 And fmx.Second = 0 Then
                Return fecha
            End If
        End If
        Return fmx
    End Function

#End Region

#Region "Lotes"
    ''' <summary>
    ''' Gets a Lote or creates into Entities 
    ''' </summary>
    ''' <param name="fecha">Fecha para el Lote a buscar o crear</param>
    ''' <returns></returns>
    Public Shared Function GetLote(fecha As DateTime) As String
        ' Looks up the Fecha row whose Fecha1 equals the value exactly, time included, so callers
        ' must pass the same date-only value each time. A missing row is created with Tag 1 and an
        ' IdLote made of the two-digit year and the day of year padded to three digits: day 45 of
        ' a year ending in 24 gives "24045". It is saved at once, so GetNextTag and SetNextTag for
        ' that date can find it.
        Dim _lote As String
        Using context As New AlraTecPoSEntities
            Dim _fecha As Fecha
            Dim getFecha = From ff In context.Fecha
                           Where ff.Fecha1 = fecha
                           Select ff
            _fecha = getFecha.SingleOrDefault
            If _fecha Is Nothing Then
                _fecha = New Fecha With {
                    .Fecha1 = fecha,
                    .IdLote = String.Concat(fecha.ToString("yy"), fecha.DayOfYear.ToString.PadLeft(3, "0")),
                    .Tag = 1
                }
                context.Fecha.Add(_fecha)
                context.SaveChanges()
                _lote = _fecha.IdLote
            Else
                _lote = _fecha.IdLote
            End If
        End Using
        Return _lote
    End Function

    Public Shared Function GetNextTag(fecha As DateTime) As Integer
        Using context As New AlraTec.PoS.ClassLibrary.AlraTecPoSEntities
            Dim nextTag As Integer

            ' Single throws when no row exists for this exact value, so GetLote must have run for
            ' the same fecha first. The stored Tag is returned unchanged, and only SetNextTag
            ' writes a new one.
            nextTag = (From ff In context.Fecha
                       Where ff.Fecha1 = fecha
                       Select ff).Single().Tag

            Return nextTag
        End Using
    End Function

    Public Shared Function SetNextTag(fecha As DateTime, nextTag As Integer) As Boolean
        Using context As New AlraTecPoSEntities
            Dim _fecha As Fecha
            Dim getFecha = From ff In context.Fecha
                           Where ff.Fecha1 = fecha
                           Select ff

            ' Uses the same exact-match lookup, where Single throws if the row is missing. It
            ' stores nextTag as given and always returns True.
            _fecha = getFecha.Single
            _fecha.Tag = nextTag
            context.SaveChanges()
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Paresa el Tag de 16 digitos a su formato completo de 4,5,4 12345-12345-1234
    ''' </summary>
    ''' <param name="tag">El tag de 16 digitos</param>
    ''' <returns></returns>
    Public Shared Function SplitTag(tag As String) As String
        ' Builds characters 0–3, a dash, characters 4–8, a dash, then characters 10–23 read as an
        ' Int64 and left-padded to at least four digits. The character at index 9 is skipped, and
        ' the input needs at least 24 characters or Substring throws.
        Return tag.Substring(0, 4) & "-" & tag.Substring(4, 5) & "-" & Convert.ToInt64(tag.Substring(10, 14)).ToString.PadLeft(4, "0")
    End Function

#End Region

#Region "Age"
    Public Shared Function Age(DOfB As DateTime) As String
        ' Month*100+day turns dates into comparable numbers, so a birthday on March 15 is 315.
        ' DateDiff by year counts only the change in year number, so one is subtracted while
        ' today's number is still below the birthday's. The Integer result is returned as text.
        If Month(Date.Today) * 100 + Date.Today.Day >=
          Month(DOfB) * 100 + DOfB.Day Then
            Return DateDiff(DateInterval.Year, DOfB, Date.Today, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        End If

        Return DateDiff(DateInterval.Year, DOfB, Date.Today, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) - _
          1
    End Function

#End Region


#Region "ErrorModel"
    ''' <summary>
    ''' Packs the status, URL and message into the ErrorModel that endpoints send as the body of
    ''' their error responses.
    ''' </summary>
    Public Shared Function CreateError(httpStatusCode As HttpStatusCode, url As String, msg As String) As ErrorModel
        Return New ErrorModel With {.Status = httpStatusCode, .Mensaje = msg, .URL = url}
    End Function

#End Region

#Region "Logs"
    Public Shared Function Log(token As String, detalle As String, tipoItem1 As String, item1 As String, Optional tipoItem2 As String = Nothing, Optional item2 As String = Nothing, Optional tipoItem3 As String = Nothing, Optional item3 As String = Nothing) As Boolean
        Dim log1 As New ClassLibrary.Log
        ' Equipo takes the IP stored inside the token, while IP takes the current request's
        ' address. Both token fields are read with validarIP False and whatever the token's
        ' validity, so a token that cannot be decrypted leaves Equipo and Usuario as Nothing.
        log1.Equipo = GlobalFunctions.ValidateToken(token, False).IP
        log1.IP = System.Web.HttpContext.Current.Request.UserHostAddress
        log1.Fecha = GlobalFunctions.MexicoTime(Now)
        log1.Usuario = GlobalFunctions.ValidateToken(token, False).Usuario
        log1.Detalle = detalle
        log1.TipoItem1 = tipoItem1
        log1.Item1 = item1
        log1.TipoItem2 = tipoItem2
        log1.Item2 = item2
        log1.TipoItem3 = tipoItem3
        log1.Item3 = item3
        ' A new entities context is created just to add and save this one row. Errors from
        ' SaveChanges reach the caller; otherwise the function returns True.
        With New ClassLibrary.AlraTecPoSEntities
            .Log.Add(log1)
            .SaveChanges()
        End With

        Return True
    End Function
#End Region

    Public Shared Function WhoAmI() As String
        ' The production setting is checked first, so if both flags are set, "productionServer" is
        ' returned.
        If My.Settings.ServidorProduccion Then
            Return "productionServer"
        ElseIf My.Settings.ServidorDesarrollo Then
            Return "developmentServer"
        Else
            Return "IDontKnow"
        End If
    End Function
End Class
