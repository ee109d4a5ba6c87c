''' <summary>
''' Certificado digital do cliente: o número de série que o C_WebService procura no repositório
''' "My" do usuário atual. Vazio, as chamadas vão sem certificado.
''' </summary>
Module CertificadoDigital
    Friend Ncert As String
End Module
