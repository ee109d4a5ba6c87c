' Stand-in for the NF-e recipient consultation service (NfeConsultaDest, layout 1.01), which can't be
' had here: a SOAP 1.2 server on 127.0.0.1 that answers consNFeDest from a documents file. The file
' holds <ret> elements of retConsNFeDest (namespace http://www.portalfiscal.inf.br/nfe), each with a
' resNFe, resCanc or resCCe that carries its NSU. A call gets the documents after the ultNSU asked for,
' a page at a time: indCont 1 while more remain, ultNSU the last NSU sent, cStat 138 with documents and
' 137 without.
' Uso: NfeConsultaDest <porta> <arquivo de documentos> [documentos por página, 50]
Imports System.Net
Imports System.Xml

Public Module NfeConsultaDest
    Private Const NS_NFE As String = "http://www.portalfiscal.inf.br/nfe"

    Public Sub Main(ByVal args() As String)
        Dim Servidor As New HttpListener
        Servidor.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        Servidor.Start()
        Console.WriteLine("NfeConsultaDest em http://127.0.0.1:" & args(0) & "/")
        Do
            Dim Contexto As HttpListenerContext = Servidor.GetContext()
            Try
                Dim Dados() As Byte = Text.Encoding.UTF8.GetBytes(Responder(Contexto.Request.InputStream, args(1), If(args.Length > 2, CInt(args(2)), 50)))
                Contexto.Response.ContentType = "application/soap+xml; charset=utf-8"
                Contexto.Response.OutputStream.Write(Dados, 0, Dados.Length)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Contexto.Response.StatusCode = 500
            End Try
            Contexto.Response.Close()
        Loop
    End Sub

    Private Function Responder(ByVal Entrada As IO.Stream, ByVal Arquivo As String, ByVal PorPagina As Integer) As String
        Dim Pedido As New XmlDocument
        Pedido.Load(Entrada)
        Dim Ns As New XmlNamespaceManager(Pedido.NameTable)
        Ns.AddNamespace("n", NS_NFE)
        Dim Cons As XmlNode = Pedido.SelectSingleNode("//n:consNFeDest", Ns)
        Dim UltNSU As Long = CLng(Cons.SelectSingleNode("n:ultNSU", Ns).InnerText)

        Dim Documentos As New XmlDocument
        Documentos.Load(Arquivo)
        Dim Depois = Documentos.SelectNodes("//n:ret", Ns).Cast(Of XmlNode).
            Select(Function(r) (NSU:=CLng(r.SelectSingleNode("*/@NSU").Value), Ret:=r)).
            Where(Function(d) d.NSU > UltNSU).OrderBy(Function(d) d.NSU).ToList()
        Dim Pagina = Depois.Take(PorPagina).ToList()

        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">" &
            "<soap12:Header>" & Pedido.SelectSingleNode("//*[local-name()='nfeCabecMsg']")?.OuterXml & "</soap12:Header>" &
            "<soap12:Body><nfeConsultaNFDestResult xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest"">" &
            "<retConsNFeDest versao=""1.01"" xmlns=""" & NS_NFE & """>" &
            "<tpAmb>" & Cons.SelectSingleNode("n:tpAmb", Ns).InnerText & "</tpAmb><verAplic>NfeConsultaDest-stub</verAplic>" &
            If(Pagina.Count > 0, "<cStat>138</cStat><xMotivo>Documento localizado para o Destinatario</xMotivo>",
                                 "<cStat>137</cStat><xMotivo>Nenhum documento localizado para o Destinatario</xMotivo>") &
            "<dhResp>" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz") & "</dhResp>" &
            "<indCont>" & If(Depois.Count > Pagina.Count, "1", "0") & "</indCont>" &
            "<ultNSU>" & If(Pagina.Count > 0, Pagina.Last.NSU, UltNSU) & "</ultNSU>" &
            String.Concat(Pagina.Select(Function(d) d.Ret.OuterXml)) &
            "</retConsNFeDest></nfeConsultaNFDestResult></soap12:Body></soap12:Envelope>"
    End Function
End Module
