''' <summary>
''' Licensa holds input fields (prefix i) and output fields (prefix o) that match those of
''' StatusXML, and loads a StatusXML by deserializing an XML file on drive C. The file name comes
''' from BBMASTER.GetPlacaMaeID. PingPong flips the Visible property of any object passed to it.
''' </summary>
Public Class Licensa
    'INPUT
    Public iIDHardware As String
    Public iMSG As String
    Public iMSG_DT As String
    Public iFORCE As String
    Public iSTATUS As String
    'OUTPUT
    Public oIDHardware As String
    Public oNOME As String
    Public oULTIMO_LOGON_SOFTWARE As String
    Public oNUMERO_DE_LOGONS As String
    Public oCERTIFICADO_DIGITAL As String
    Public oIP As String

    ''' <summary>
    ''' The path is built once for each instance, with "/" and "\" removed and spaces trimmed, so an
    ''' ID of " AB/12 " gives "C:\AB12.xml".
    ''' </summary>
    Private caminhoXML_UPLOAD As String = ("C:\" & BBMASTER.GetPlacaMaeID.Replace("/", "").Replace("\", "").Trim & ".xml")
    Private ds As DataSet
    Private dt As DataTable
    Private dv As DataView


    ''' <summary>
    ''' sender is late-bound, so any object with a settable Boolean Visible works; the function
    ''' returns Nothing.
    ''' </summary>
    Friend Function PingPong(ByVal sender)

        If sender.Visible = True Then
            sender.Visible = False
        Else
            sender.Visible = True
        End If

    End Function
    Public Function GetOBJETO_statusxml() As StatusXML

        Dim serializador As New Xml.Serialization.XmlSerializer(GetType(StatusXML))
        ' FileMode.Open throws if the file does not exist, and the exception reaches the caller.
        Dim arq As New System.IO.FileStream(caminhoXML_UPLOAD, System.IO.FileMode.Open)
        Dim status = CType(serializador.Deserialize(arq), StatusXML)
        arq.Close()
        Return status

    End Function

End Class

''' <summary>
''' XmlSerializer maps each public field to an element of the same name, so renaming a field changes
''' which XML element fills it.
''' </summary>
Public Class StatusXML
    'STATUS DO CLIENTE NO SISTEMA

    'OUTPUT
    Public oIDHardware As String
    Public oNOME As String
    Public oULTIMO_LOGON_SOFTWARE As String
    Public oNUMERO_DE_LOGONS As String
    Public oCERTIFICADO_DIGITAL As String
    Public oIP As String

    'INPUT

    Public iIDHardware As String
    Public iMSG As String
    Public iMSG_DT As String
    Public iFORCE As String
    Public iSTATUS As String

End Class
