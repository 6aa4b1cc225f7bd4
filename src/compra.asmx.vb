Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data
Imports System.Data.Odbc
Imports System.Xml
Imports System.Text
Imports System.Configuration


''' <summary>
''' Records a ticket purchase as an invoice through the facbyy stored procedure and answers with a
''' small XML document saying whether it worked. comint finds the server and database pair for the
''' given teatro in scoini and opens a second ODBC connection from that pair. For each such row it
''' checks datfac for an invoice of the same secuencia, calls facbyy only when none exists, then
''' counts again to choose "Exitosa" or "Fallida". The answer travels through a uniquely named XML
''' file, written under one configured path and loaded from another, so both settings must resolve
''' to the same file.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class compra
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' destea and alftea of the current dattea row, used to build the per-row connection string.
    ''' </summary>
    Dim des_tea_l As String = ""
    Dim alf_tea_l As String = ""
    ''' <summary>
    ''' Outcome text carried from the invoice checks into the XML answer.
    ''' </summary>
    Dim respuesta As String = ""
    ''' <summary>
    ''' Invoice counts before and after facbyy.
    ''' </summary>
    Dim con_int_l As Integer = 0
    Dim con_in1_l As Integer = 0
    Public bar_int_l As Double = 0
    Public elite As Double = 0
    ''' <summary>
    ''' Holds the month abbreviation while today's date is reformatted.
    ''' </summary>
    Dim fecha_factura As String

    ''' <summary>
    ''' Returns the loaded XML answer; the incoming fecha_funcion is replaced by today's date before
    ''' any use.
    ''' </summary>
    <WebMethod()> _
    Public Function comint(ByVal teatro As Double, ByVal secuencia As Double, ByVal can_entradas As Double, ByVal tarifa As Double, ByVal tiene_tarjeta As String, ByVal correo As String, ByVal autorizacion_visa As String, ByVal referencia As Double, ByVal sec_papaya As Double, ByVal monedapago As String, ByVal fecha_funcion As String, ByVal total_compra As Double) As XmlDocument

        Dim ruta As String
        Dim resp_xml As XmlDocument = New XmlDocument
        Dim dir_xml_g As String
        ' Format "N" gives 32 hex digits without hyphens, so each call writes and deletes its own
        ' file.
        Dim sec_xml_l As String = Guid.NewGuid().ToString("N") & ".xml"

        Dim rs As OdbcDataReader

        ruta = "DSN=SERVIDOR;PASSWORD=<password>;SRVR=SERVIDOR;DB=scoini;UID=score;"

        Dim cm3 As OdbcCommand = New OdbcCommand
        Dim oCn3 As OdbcConnection = New OdbcConnection

        cm3 = New OdbcCommand("SELECT destea, alftea" & _
        " FROM dattea where usutea= " & teatro.ToString() & "")
        oCn3 = New OdbcConnection(ruta)
        oCn3.Open()
        cm3.Connection = oCn3
        rs = cm3.ExecuteReader()

        ' Every matching row repeats the whole flow and writes the same file name, so only the
        ' last row's answer is returned; loading it needs at least one row.
        While rs.Read
            Me.des_tea_l = rs.GetValue(0)
            Me.alf_tea_l = rs.GetValue(1)

            Dim ruta2 As String = "DSN=" + des_tea_l.Trim.ToUpper + ";PASSWORD=<password>;SRVR=" + des_tea_l.Trim.ToUpper + ";DB=" + alf_tea_l.Trim + ";UID=score;"
            Dim oCn2 As OdbcConnection = New OdbcConnection

            oCn2 = New OdbcConnection(ruta2)
            oCn2.Open()
            Dim cm2 As OdbcCommand = New OdbcCommand

            Dim fecha As Date
            Dim hora, minuto, hm As String

            fecha = Now
            ' Only today's date counts; the caller's fecha_funcion is overwritten.
            fecha_funcion = Format(Now(), "yyyyMMdd")

            fecha_factura = fecha_funcion.Substring(4, 2)
            If fecha_factura = "01" Then fecha_factura = "jan "
            If fecha_factura = "02" Then fecha_factura = "feb "
            If fecha_factura = "03" Then fecha_factura = "mar "
            If fecha_factura = "04" Then fecha_factura = "apr "
            If fecha_factura = "05" Then fecha_factura = "may "
            If fecha_factura = "06" Then fecha_factura = "jun "
            If fecha_factura = "07" Then fecha_factura = "jul "
            If fecha_factura = "08" Then fecha_factura = "aug "
            If fecha_factura = "09" Then fecha_factura = "sep "
            If fecha_factura = "10" Then fecha_factura = "oct "
            If fecha_factura = "11" Then fecha_factura = "nov "
            If fecha_factura = "12" Then fecha_factura = "dec "
            ' A yyyyMMdd value with month 03 and day 05 becomes "mar 05 " followed by the
            ' four-digit year, the text used in the datfac filter and for @fveext.
            fecha_funcion = fecha_factura & fecha_funcion.Substring(6, 2) & " " & fecha_funcion.Substring(0, 4)

            If tiene_tarjeta = "S" Then
                cm2 = New OdbcCommand("SELECT isnull(datclf.barclf,0)" & _
                " FROM datclf, dateli " & _
                " WHERE datclf.keyclf = dateli.keyeli " & _
                " and datclf.estclf like 'A' " & _
                " and  dateli.logeli like ?")
                cm2.Connection = oCn2
                cm2.Parameters.AddWithValue("@logeli", correo.ToString())
                Dim rs2 As OdbcDataReader

                rs2 = cm2.ExecuteReader()
                ' If several rows match, the last one wins; if none match, bar_int_l keeps its
                ' earlier value.
                While rs2.Read
                    Me.bar_int_l = rs2.GetValue(0)
                End While
                Me.elite = Me.bar_int_l
            Else
                Me.elite = 0
            End If

            ' Counts invoices at punfac 77 for this secuencia dated today or later; any hit marks
            ' the purchase "Fallida" without calling facbyy.
            cm2 = New OdbcCommand("select  count(*)" & _
                   " from datfac" & _
                   " where  fecfac  >= '" + fecha_funcion + "'" & _
                   " and  punfac = 77" & _
                   " and secfac =" + secuencia.ToString)
            cm2.Connection = oCn2
            Dim rs1 As OdbcDataReader

            rs1 = cm2.ExecuteReader()
            While rs1.Read
                Me.con_int_l = rs1.GetValue(0)
            End While

            If Me.con_int_l >= 1 Then
                Me.respuesta = "Fallida"
            Else

                ' ODBC binds parameters by position, so the Add calls below must stay in the order
                ' of the 23 question marks; the names are only labels.
                cm2 = New OdbcCommand("{call facbyy (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)}", oCn2)
                cm2.CommandType = CommandType.StoredProcedure

                cm2.Parameters.Add("@purext", OdbcType.Int, 2)
                cm2.Parameters("@purext").Value = 77

                cm2.Parameters.Add("@tddext", OdbcType.VarChar, 1)
                cm2.Parameters("@tddext").Value = "X" 'boleteria

                cm2.Parameters.Add("@fveext", OdbcType.DateTime)
                cm2.Parameters("@fveext").Value = fecha_funcion

                cm2.Parameters.Add("@resext", OdbcType.Int, 12)
                cm2.Parameters("@resext").Value = secuencia

                cm2.Parameters.Add("@sysext", OdbcType.DateTime)
                cm2.Parameters("@sysext").Value = fecha

                cm2.Parameters.Add("@totext", OdbcType.Double, 14)
                cm2.Parameters("@totext").Precision = 4
                cm2.Parameters("@totext").Value = total_compra

                cm2.Parameters.Add("@basext", OdbcType.Double, 14)
                cm2.Parameters("@basext").Value = 0

                cm2.Parameters.Add("@ivaext", OdbcType.Double, 14)
                cm2.Parameters("@ivaext").Value = 0

                cm2.Parameters.Add("@efeext", OdbcType.Double, 14)
                cm2.Parameters("@efeext").Value = 0

                cm2.Parameters.Add("@tcrext", OdbcType.Double, 14)
                cm2.Parameters("@tcrext").Value = 0

                cm2.Parameters.Add("@tdbext", OdbcType.Double, 14)
                cm2.Parameters("@tdbext").Value = 0

                cm2.Parameters.Add("@cmkext", OdbcType.Double, 14)
                cm2.Parameters("@cmkext").Value = total_compra

                cm2.Parameters.Add("@pesext", OdbcType.Double, 14)
                cm2.Parameters("@pesext").Value = 0

                cm2.Parameters.Add("@otrext", OdbcType.Double, 14)
                cm2.Parameters("@otrext").Value = 0

                ' Builds hour and zero-padded minute as one number: 9:05 gives "9" and "05", so
                ' 905; 14:30 gives 1430.
                minuto = Minute(fecha)
                If CInt(minuto) < 10 Then
                    hora = Hour(fecha)
                    minuto = "0" & minuto
                    hm = hora & minuto
                Else
                    hora = Hour(fecha)
                    minuto = Minute(fecha)
                    hm = hora & minuto
                End If

                cm2.Parameters.Add("@hymext", OdbcType.Int, 4)
                cm2.Parameters("@hymext").Value = CInt(hm)

                cm2.Parameters.Add("@swxext", OdbcType.VarChar, 1)
                cm2.Parameters("@swxext").Value = "" 'boleteria

                cm2.Parameters.Add("@recext", OdbcType.Double, 14)
                cm2.Parameters("@recext").Value = 0

                cm2.Parameters.Add("@fobext", OdbcType.VarChar, 1)
                cm2.Parameters("@fobext").Value = "G" 'boleteria

                cm2.Parameters.Add("@rucext", OdbcType.Int, 14)
                cm2.Parameters("@rucext").Value = 0

                cm2.Parameters.Add("@desext", OdbcType.VarChar, 50)
                cm2.Parameters("@desext").Value = ""

                cm2.Parameters.Add("@eliext", OdbcType.Int, 12)
                cm2.Parameters("@eliext").Value = Me.elite

                cm2.Parameters.Add("@usuext", OdbcType.Int, 12)
                cm2.Parameters("@usuext").Value = 2020

                cm2.Parameters.Add("@errext", OdbcType.VarChar, 50)
                ' The outcome is decided by the recount below, not by @errext.
                cm2.Parameters("@errext").Direction = ParameterDirection.Output
                Dim rsx21 As OdbcDataReader

                ' Reads through any rows facbyy returns.
                rsx21 = cm2.ExecuteReader()
                While rsx21.Read
                End While

                ' Reset so a value left from an earlier row cannot pass as success.
                Me.con_in1_l = 0
                ' Same filter as the check before the call.
                cm2 = New OdbcCommand("select  count(*)" & _
                       " from datfac" & _
                       " where  fecfac  >= '" + fecha_funcion + "'" & _
                       " and  punfac = 77" & _
                       " and secfac =" + secuencia.ToString)
                cm2.Connection = oCn2
                Dim rs11 As OdbcDataReader

                rs11 = cm2.ExecuteReader()
                While rs11.Read
                    Me.con_in1_l = rs11.GetValue(0)
                End While

                ' A row that now exists means facbyy created the invoice.
                If Me.con_in1_l >= 1 Then
                    Me.respuesta = "Exitosa"
                Else
                    Me.respuesta = "Fallida"
                End If

            End If

            ' ChangeExtension puts the GUID name in place of the setting's extension: a setting
            ' "out\resp.tmp" becomes "out\resp.<32 hex digits>.xml".
            dir_xml_g = IO.Path.ChangeExtension(ConfigurationManager.AppSettings("Dir_xml_g"), sec_xml_l)
            Dim objUTF As New UTF8Encoding()

            Dim escritor As XmlTextWriter = New XmlTextWriter(dir_xml_g, objUTF)

            With escritor
                Try
                    .WriteStartDocument()
                    .WriteStartElement("TRANSACCION_COMPRA")
                    .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                    ' Points readers at RESERVA.xsd for the answer's layout.
                    .WriteAttributeString("xsi:noNamespaceSchemaLocation", "RESERVA.xsd")

                    .WriteStartElement("Respuesta")
                    ' Respuesta carries "Exitosa" or "Fallida"; Error_en_proceso is always written
                    ' empty.
                    .WriteValue(Me.respuesta)
                    .WriteEndElement()

                    .WriteStartElement("Error_en_proceso")
                    .WriteValue("")
                    .WriteEndElement()
                Catch ex As Exception
                    .WriteAttributeString("Error_en_Sistema", ex.Message)
                End Try

                ' Closes TRANSACCION_COMPRA; Close then flushes and releases the file so it can be
                ' loaded after the loop.
                .WriteEndElement()

                .Close()

            End With

            oCn2.Close()

        End While

        oCn3.Close()

        ' Must yield the same file the loop wrote, since both settings are combined with the same
        ' GUID name.
        Dim loa_fil_l As String = IO.Path.ChangeExtension(ConfigurationManager.AppSettings("Loa_Fil_g"), sec_xml_l)

        resp_xml.Load(loa_fil_l)
        ' The answer now lives in memory, so the file is removed to keep the folder from filling
        ' with one file per call.
        IO.File.Delete(loa_fil_l)
        Return resp_xml
    End Function

End Class
