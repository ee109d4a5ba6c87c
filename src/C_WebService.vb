Imports System.Net
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Cliente do serviço de consulta do destinatário (NfeConsultaDest, consNFeDest / retConsNFeDest 1.01)
''' em SOAP 1.2. Cada chamada traz uma página de documentos a partir do ultNSU pedido.
''' </summary>
Public Class C_WebService
    Private Const NS_NFE As String = "http://www.portalfiscal.inf.br/nfe"
    Private Const NS_WSDL As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest"
    Private Url As ListaUrl

    Public Sub New(ByVal Url As ListaUrl)
        Me.Url = Url
    End Sub

    ''' <summary>
    ''' Built by WsUrls.BuscaURL; when the ini has no key, its NfeConsultaDest is empty,
    ''' WebRequest.Create throws, and the error comes back as msgResultado.
    ''' </summary>
    Public Class ListaUrl
        Public NfeConsultaDest As String
        Public tpAmb As String
    End Class

    ''' <summary>
    ''' One per document in the page, in response order; UltNSUConsultado is Nothing when the
    ''' document has no NSU attribute.
    ''' </summary>
    Public Class RetRecibo
        Public UltNSUConsultado As String
    End Class

    Public Class RetRetorno
        Public tpAmb, cStat, msgResultado, dhResp, indCont, ultNSU, cUF As String
        Public chNFE, CNPJ, xnome, IE, DataEmi, digitalValor, dhRecbto, cSiteNF, CSiteConfig, dhevento, descEvento As String
        Public L_Retornos As New List(Of RetRecibo)
    End Class

    ''' <summary>
    ''' Uma falha volta como RetRetorno com o erro em msgResultado, indCont 0 e o mesmo ultNSU.
    ''' Com vários documentos na página, os campos do resumo são os do último.
    ''' </summary>
    Public Function ConsultaNfeManifest(ByVal ultNSU As String, ByVal indNFe As String, ByVal indEmi As String, ByVal CNPJ As String, ByVal cUF As String) As RetRetorno
        Dim Retorno As New RetRetorno
        Try
            ' Each argument is placed in the XML as it stands, so it must hold no markup
            ' characters; a CNPJ or NSU made of digits qualifies.
            Dim Envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">" &
                "<soap12:Header><nfeCabecMsg xmlns=""" & NS_WSDL & """><cUF>" & cUF & "</cUF><versaoDados>1.01</versaoDados></nfeCabecMsg></soap12:Header>" &
                "<soap12:Body><nfeDadosMsg xmlns=""" & NS_WSDL & """><consNFeDest versao=""1.01"" xmlns=""" & NS_NFE & """>" &
                "<tpAmb>" & Url.tpAmb & "</tpAmb><xServ>CONSULTAR NFE DEST</xServ><CNPJ>" & CNPJ & "</CNPJ>" &
                "<indNFe>" & indNFe & "</indNFe><indEmi>" & indEmi & "</indEmi><ultNSU>" & ultNSU & "</ultNSU>" &
                "</consNFeDest></nfeDadosMsg></soap12:Body></soap12:Envelope>"

            Dim Pedido As HttpWebRequest = WebRequest.Create(Url.NfeConsultaDest)
            Pedido.Method = "POST"
            Pedido.ContentType = "application/soap+xml; charset=utf-8; action=""" & NS_WSDL & "/nfeConsultaNFDest"""
            ' The certificate is looked up by serial number on every call; validOnly False also
            ' finds certificates that fail validation, and no match throws into the Catch.
            If Not String.IsNullOrEmpty(CertificadoDigital.Ncert) Then
                Dim Repositorio As New X509Store(StoreName.My, StoreLocation.CurrentUser)
                Repositorio.Open(OpenFlags.ReadOnly)
                Dim Achados = Repositorio.Certificates.Find(X509FindType.FindBySerialNumber, CertificadoDigital.Ncert, False)
                Repositorio.Close()
                If Achados.Count = 0 Then Throw New Exception("Certificado " & CertificadoDigital.Ncert & " não encontrado")
                Pedido.ClientCertificates.Add(Achados(0))
            End If
            Dim Dados() As Byte = Text.Encoding.UTF8.GetBytes(Envelope)
            Using Corpo = Pedido.GetRequestStream()
                Corpo.Write(Dados, 0, Dados.Length)
            End Using
            Dim Resposta As New XmlDocument
            ' A non-success HTTP status makes GetResponse throw a WebException, so a server fault
            ' also ends in the Catch.
            Using Resp = Pedido.GetResponse(), Leitor = Resp.GetResponseStream()
                Resposta.Load(Leitor)
            End Using

            Dim Ns As New XmlNamespaceManager(Resposta.NameTable)
            Ns.AddNamespace("n", NS_NFE)
            ' Without retConsNFeDest, Ret is Nothing: the fields read as Nothing and the
            ' SelectNodes below throws into the Catch.
            Dim Ret As XmlNode = Resposta.SelectSingleNode("//n:retConsNFeDest", Ns)
            Retorno.tpAmb = Ler(Ret, "tpAmb")
            Retorno.cStat = Ler(Ret, "cStat")
            Retorno.msgResultado = Ler(Ret, "xMotivo")
            Retorno.dhResp = Ler(Ret, "dhResp")
            ' A missing indCont reads as 0, meaning no further page, and a missing ultNSU keeps
            ' the one sent: asked from 100 with none returned, the next call asks from 100 again.
            Retorno.indCont = If(Ler(Ret, "indCont"), "0")
            Retorno.ultNSU = If(Ler(Ret, "ultNSU"), ultNSU)
            ' The path runs Envelope, Header, the header's first child element, then its cUF,
            ' matched by local name whatever the namespace.
            Retorno.cUF = Ler(Resposta.DocumentElement, "Header/*/cUF")
            ' Each element child of each ret is one document; the fields are rewritten for each
            ' document, so a field the last document lacks ends as Nothing even if an earlier
            ' document had it.
            For Each Doc As XmlNode In Ret.SelectNodes("n:ret/*", Ns)
                Retorno.L_Retornos.Add(New RetRecibo With {.UltNSUConsultado = Doc.Attributes("NSU")?.Value})
                Retorno.chNFE = Ler(Doc, "chNFe")
                Retorno.CNPJ = Ler(Doc, "CNPJ")
                Retorno.xnome = Ler(Doc, "xNome")
                Retorno.IE = Ler(Doc, "IE")
                Retorno.DataEmi = Ler(Doc, "dEmi")
                Retorno.digitalValor = Ler(Doc, "digVal")
                Retorno.dhRecbto = Ler(Doc, "dhRecbto")
                Retorno.cSiteNF = Ler(Doc, "cSitNFe")
                Retorno.CSiteConfig = Ler(Doc, "cSitConf")
                Retorno.dhevento = Ler(Doc, "dhEvento")
                Retorno.descEvento = Ler(Doc, "descEvento")
            Next
        Catch ex As Exception
            Retorno.msgResultado = ex.Message
            Retorno.indCont = "0"
            Retorno.ultNSU = ultNSU
        End Try
        Return Retorno
    End Function

    ' Texto do elemento no caminho dado (nomes sem namespace, separados por /), ou Nothing.
    Private Function Ler(ByVal No As XmlNode, ByVal Caminho As String) As String
        ' Each name descends one level to the first child element with that local name, so
        ' prefixes never matter, and * takes the first child of any name; a Nothing node at any
        ' step gives Nothing.
        For Each Nome As String In Caminho.Split("/"c)
            If No Is Nothing Then Return Nothing
            No = No.SelectSingleNode(If(Nome = "*", "*", "*[local-name()='" & Nome & "']"))
        Next
        Return No?.InnerText
    End Function
End Class
