' Decides whether the program may run by reading keys from configurar.ini beside the executable
' and checking them against a drive serial number and today's date; the class also holds shared
' public state and small conversion helpers for its callers. valida_licencia drives the check:
' LeerIni fetches the "licencia", "licencia_nueva" and "control" keys, Desencriptar turns the
' control value from hex pairs into text, numeroserie reads a drive serial, and numero_lic with
' formato_fecha2 turns the letter-coded expiry into digits and a readable date. Each failure
' message goes through the class's own MsgBox, which stores the text in public fields and raises
' Imprimir so a listener can read it through getmensaje, getlinea and gettotal.
Imports ADODB
Imports System
Imports System.Xml

Public Class Licencia
    Public glblicencia As String
    Public glblicencia2 As String
    Public validar_error As String
    Public gstrconexion As String
    Public gstrusuario As String
    Public conteo As Integer = 0
    'factura con detalle
    Public strxml_factura_detalle As String

    Public sub_total_detalle As Long

    Public global_fecha_documento As String
    Public global_rut As String
    Public global_rut_sinDVR As String
    Public global_mensaje As String
    Public global_trabajador_creados As Long
    Public global_trabajador_error As Long
    ''' <summary>
    ''' Upper bounds in VB are inclusive, so this holds 6 by 2001 strings.
    ''' </summary>
    Public glbimpuestos(5, 2000) As String
    Public strimpuesto As String
    Public glb_strmonto_otro As String
    Public glbidimpuesto As Long
    Public pmensaje As String
    Public plinea As String
    Public pnumlineas As String
    Public maximo_arreglo As Long
    Public linea As Long
    Public numlineas As Long
    Public txtmensaje_aux As String
    Public empresa As String
    Public mensaje_de_proceso As String
    ''' <summary>
    ''' Opened only through conectar; valida_codigo declares its own local connection with the same
    ''' name, which hides this one inside that function.
    ''' </summary>
    Public ocon As New ADODB.Connection

    Public cmbbase, txtarchivo, strano, strperiodo, txtmensaje, strconexion, strconexion_blanco As String
    Dim gstrrut, gstrnombre, gstractivo_fijo As String
    Public glbfilas As Integer


    'Evento
    Public Event Imprimir As EventHandler
    Private glbdatos(10, 15) As String


    'variables para proceso de generar libro contable
    Dim gstrfactura_cobrar, gstrboleta_cobrar As String
    Dim gstrfactura_cobrar_req, gstrboleta_cobrar_req As String
    Dim gstrfactura_pagar, gstrboleta_pagar As String
    Dim gstrfactura_pagar_req, gstrboleta_pagar_req As String
    Public gstriva, gstrotros_impuestos As String
    Public gstriva_compra, gstrotros_impuestos_compra As String
    Dim gstrhonorarios_pagar As String
    Dim gstrretencion_seg_cat, gstrhonorarios_pagar_req As String
    Dim gstrcuenta_venta, gstrauxiliar_venta, gstrn_cuenta_venta, gstrn_auxiliar_venta As String
    Dim gstrcuenta_compra, gstrauxiliar_compra, gstrn_cuenta_compra, gstrn_auxiliar_compra As String
    Dim gstrcuenta_honorario, gstrauxiliar_honorario, gstrn_cuenta_honorario, gstrn_auxiliar_honorario As String
    Public glbCorrelativo As String
    ''' <summary>
    ''' ANSI Win32 INI reader used by LeerIni; the caller must pass a preallocated buffer and its
    ''' size.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
        (ByVal lpSectionName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As String, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Long
    Private Declare Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Long

    Public Sub conectar(ByVal strconexion As String)
        ocon.Open(strconexion)
    End Sub
    ''' <summary>
    ''' Hides the VB MsgBox, so no dialog appears and the two numeric-text arguments are ignored.
    ''' Apostrophes become acute accents and the text is cut to 1000 characters before it is stored.
    ''' plinea holds the current line only while Imprimir handlers run and is cleared right after,
    ''' so getlinea returns it only from inside a handler.
    ''' </summary>
    Public Sub MsgBox(ByVal mensaje As String, ByVal numero1 As String, ByVal numero2 As String)
        mensaje = mensaje.Replace("'", "´")
        mensaje = Mid(mensaje, 1, 1000)
        mensaje_de_proceso = mensaje
        conteo = conteo + 1
        pmensaje = mensaje
        plinea = linea.ToString
        pnumlineas = numlineas.ToString
        Console.WriteLine(pmensaje)
        RaiseEvent Imprimir(Me, EventArgs.Empty)
        plinea = ""
    End Sub
    Public Function getmensaje() As String
        Return pmensaje
    End Function
    Public Function getlinea() As String
        Return plinea
    End Function
    Public Function gettotal() As String
        Return pnumlineas
    End Function
    
    ''' <summary>
    ''' VB's = compares a Nothing string as an empty string, so both Nothing and "" give True here,
    ''' and the same holds in Nulo and Nulo_cero below.
    ''' </summary>
    Function IsNull(ByVal dato As String) As Boolean

        If dato = Nothing Then IsNull = True Else IsNull = False

    End Function
    Function Nulo(ByVal dato As String) As String
        If dato = Nothing Then dato = ""
        Return dato
    End Function
    Function Nulo_cero(ByVal dato As String) As String
        If dato = Nothing Or dato = "" Then dato = "0"
        Return dato
    End Function
    ''' <summary>
    ''' A missing node yields ""; when tipo is "n", empty text becomes "0" so the result can be
    ''' parsed as a number.
    ''' </summary>
    Public Function nodo_texto(ByVal nodo As Xml.XmlNode, ByVal tipo As String) As String

        Dim texto As String
        texto = ""
        If nodo IsNot Nothing Then
            texto = nodo.InnerText
        End If
        If tipo = "n" And texto = "" Then
            texto = "0"
        End If
        Return texto
    End Function
    ''' <summary>
    ''' Right keeps the last two characters, so day 5 gives "05" and day 12 gives "12" from "012";
    ''' the result is dd/mm/yyyy.
    ''' </summary>
    Public Function getdate() As String
        Return (Right("0" & Day(Now), 2) & "/" & _
        Right("0" & Month(Now), 2) & "/" & _
        Year(Now))
    End Function

    ''' <summary>
    ''' Needs the strconexion field set beforehand and opens and closes its own connection. Math.Max
    ''' keeps the declared parameter size at least 1 even for an empty code. Returns "OK" when any
    ''' product row matches, otherwise "NO".
    ''' </summary>
    Public Function valida_codigo(ByVal codigo As String) As String
        Dim ocon As New ADODB.Connection
        Dim rst As ADODB.Recordset
        Dim retorno As String
        Dim strquery As String
        Dim cmd As New ADODB.Command
        ocon.Open(strconexion)
        strquery = "select codigo from producto where codigo=?"
        cmd.ActiveConnection = ocon
        cmd.CommandText = strquery
        cmd.Parameters.Append(cmd.CreateParameter("codigo", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(codigo), 1), Nulo(codigo)))
        rst = cmd.Execute()
        If Not rst.EOF Then
            retorno = "OK"
        Else
            retorno = "NO"
        End If

        rst = Nothing
        ocon.Close()
        Return retorno

    End Function
    Public Function prueba() As String
        Return "Hola mundo"
    End Function
    ''' <summary>
    ''' Maps the letters K,T,S,N,M,W,V,Q,Y,U to the digits 0 to 9 in that order and drops every
    ''' other character; for example "TSK" gives "120" and "TxS" gives "12".
    ''' </summary>
    Public Function numero_lic(ByVal strnumero As String) As String
        Dim i As Integer
        Dim strvalor As String
        Dim strcadena1 As String
        Dim strvalor3 As String
        strvalor = ""
        For i = 1 To Len(strnumero)
            strcadena1 = Mid(strnumero, i, 1)
            If strcadena1 = "K" Then
                strvalor3 = 0
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "T" Then
                strvalor3 = 1
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "S" Then
                strvalor3 = 2
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "N" Then
                strvalor3 = 3
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "M" Then

                strvalor3 = 4
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "W" Then
                strvalor3 = 5
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "V" Then
                strvalor3 = 6
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "Q" Then
                strvalor3 = 7
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "Y" Then
                strvalor3 = 8
                strvalor = strvalor & strvalor3
            End If
            If strcadena1 = "U" Then
                strvalor3 = 9
                strvalor = strvalor & strvalor3
            End If
        Next
        Return strvalor
    End Function
    ''' <summary>
    ''' Runs three checks in order and returns False at the first one that fails: the control value
    ''' must match both license keys, the license must start with a number derived from the C: or D:
    ''' serial, and the coded expiry must not be earlier than today.
    ''' </summary>
    Public Function valida_licencia() As Boolean
        On Error GoTo L0
        Dim serialnumber
        Dim serialnumberv2
        Dim serialnumberv3
        Dim strfecha As String
        Dim strserial, strserial3, strserial2, strlicencia, strserialnumber As String
        Dim lnserve As Boolean = False
        glblicencia = LeerIni("licencia")
        glblicencia2 = LeerIni("licencia_nueva")
        strserialnumber = LeerIni("licencia_nueva")
        strlicencia = Desencriptar(LeerIni("control"))
        strserial3 = LeerIni("licencia")

        ' The decoded control text must equal licencia_nueva, a semicolon, then licencia; a
        ' decoding error leaves Nothing, which compares as "" here.
        If strlicencia <> (strserialnumber & ";" & strserial3) Then
            MsgBox(" Licencia expirada, conectese a www.licencias-software.example para comprar una licencia " & Err.Description, "16", "Mensaje")
            Return lnserve
        End If

        serialnumberv2 = numeroserie("c:")
        ' Example: a serial of 100 gives 300 + 8345367323 = 8345367623, so the first 10 characters
        ' of licencia must have that numeric value.
        serialnumber = Val(serialnumberv2) * 3 + 8345367323.0#
        strserial = serialnumber

        ' When C: does not match, the same derivation is retried with D:, and both serials are
        ' shown if neither matches.
        If Val(Mid(glblicencia, 1, Len(strserial))) <> Val(strserial) Then
            serialnumberv3 = serialnumberv2
            serialnumberv2 = numeroserie("d:")
            serialnumber = Val(serialnumberv2) * 3 + 8345367323.0#
            strserial = serialnumber
            If Val(Mid(glblicencia, 1, Len(strserial))) <> Val(strserial) Then
                MsgBox(" Licencia no válida numero de serie disco c:" & serialnumberv3 & " o serie disco d:" & serialnumberv2, "16", "Mensaje")
                Return lnserve
            End If
        End If


        strfecha = Mid(glblicencia2, 1, 8)


        ' The first 8 characters of licencia_nueva decode to yyyymmdd digits, compared with today
        ' built the same way (year*10000 + month*100 + day); an expiry equal to today still
        ' passes.
        If Val(numero_lic(strfecha)) < Year(Now) * 10000 + Month(Now) * 100 + Day(Now) Then
            MsgBox("Licencia expirada, fecha de expiración " + formato_fecha2(numero_lic(strfecha)) + ", conectese a www.licencias-software.example para comprar una licencia", "16", "Mensaje")
            Return lnserve
        End If

        Return True
' Any runtime error in the checks ends here and returns False.
L0:
        MsgBox("Problemas de licencia", "16", "Mensaje")
        Return lnserve
    End Function
    Function App_Path() As String

        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Reads from section "zeus" into a 250-character buffer prefilled with spaces, which is also
    ''' passed as the default value.
    ''' </summary>
    Public Function LeerIni(ByVal item As String)
        Dim RetVal, Precio, sSection, Item4, sFile As String
        Dim nSize, Result As Integer

        On Error GoTo L0
        sSection = "zeus"
        nSize = 250
        sFile = App_Path() + "\configurar.ini"

        Item4 = Space(250)
        RetVal = Item4

        Result = GetPrivateProfileString(sSection, item, Item4, RetVal, nSize, sFile)
        ' Trim removes the spare padding spaces, and the last character dropped is the terminator
        ' the API writes after the value, so "value" plus terminator becomes "value".
        Return (Mid(Trim(RetVal), 1, Len(Trim(RetVal)) - 1))

' On error the result is "" and the error text is reported through MsgBox.
L0:
        LeerIni = ""
        MsgBox(Err.Description, "16", "Mensaje")
    End Function
    ''' <summary>
    ''' Reads the input two characters at a time as a hex byte and appends that character, so "4142"
    ''' gives "AB"; an odd final character is read as a one-character pair.
    ''' </summary>
    Function Desencriptar(ByVal DataValue)
        Dim Original As String

        On Error GoTo L0
        Dim k As Long
        For k = 1 To Len(DataValue) Step 2
            Dim s As String
            s = Mid(CStr(DataValue), k, 2)
            Original = Original & Chr(ConvToInt(s))
        Next k
        Desencriptar = Original
        Exit Function
' On error the function returns without setting a value.
L0:
    End Function
    ''' <summary>
    ''' A digit counts as its value and a letter as its code minus 55, so "A" to "F" become 10 to 15
    ''' and only uppercase letters work; "3F" gives 48 + 15 = 63.
    ''' </summary>
    Private Function ConvToInt(ByVal x As String) As Integer
        Dim result As Integer

        Dim c1 As String
        Dim c2 As String
        c1 = Mid$(x, 1, 1)
        c2 = Mid$(x, 2, 1)

        'Convert digit 1
        If IsNumeric(c1) Then
            result = 16 * Int(c1)
        Else
            result = (Asc(c1) - 55) * 16
        End If

        'Add digit 2 
        If IsNumeric(c2) Then
            result = result + Int(c2)
        Else
            result = result + (Asc(c2) - 55)
        End If

        Return result
    End Function
    ''' <summary>
    ''' Uses FileSystemObject to read the drive's volume serial; on any error it returns a fixed
    ''' number, so valida_licencia still has a value to derive from.
    ''' </summary>
    Function numeroserie(ByVal drvPath)
        On Error GoTo L0
        Dim fs, d, sn
        fs = CreateObject("Scripting.FileSystemObject")
        d = fs.GetDrive(fs.GetDriveName(drvPath))
        sn = d.SerialNumber
        d = Nothing
        fs = Nothing
        numeroserie = sn

        Exit Function
L0:
        numeroserie = 1234567890
        Exit Function
    End Function
    ''' <summary>
    ''' An 8-character yyyymmdd string is reordered to dd/mm/yyyy, as in "AAAABBCC" becoming
    ''' "CC/BB/AAAA"; any other length is returned unchanged.
    ''' </summary>
    Public Function formato_fecha2(ByVal strfecha As String)
        Dim strvuelta As String
        If Len(strfecha) = 8 Then
            strvuelta = Mid(strfecha, 7, 2) & "/" & Mid(strfecha, 5, 2) & "/" & Mid(strfecha, 1, 4)
        Else
            strvuelta = strfecha
        End If
        Return strvuelta

    End Function
    ''' <summary>
    ''' Creates a Licencia and runs only valida_licencia; the Boolean result is turned into "True"
    ''' or "False" and written to the console.
    ''' </summary>
    Shared Sub Main()
        Dim strconexion As String
        Dim cmbbase, strano, strperiodo, txtarchivo As String
        strconexion = "provider=Microsoft.Jet.OLEDB.4.0; Data Source=C:\remuneracion2012\remuneracion_prod2012.mdb;Persist Security Info=False;"
        txtarchivo = "C:\PRUEBA_CARGA\archivo_trabajador.csv"
        cmbbase = "3"
        strano = "2018"
        strperiodo = "7"
        Dim gstrdirectorio_mapeo = "C:\mi proyecto\desarrollo\importador_libro\"
        Dim gstrdirectorio_log = "http://importador.servidor.example/migrador/"
        Dim empresa = New Licencia
        Dim strlicencia As String

        strlicencia = empresa.valida_licencia
        Console.Write(strlicencia)
        Console.Write(strlicencia)
    End Sub
End Class
