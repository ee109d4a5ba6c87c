''' <summary>
''' Endereço do NfeConsultaDest por UF e ambiente (1 produção, 2 homologação), lido da seção [WsUrls]
''' do RenlaTor.ini ao lado do programa. O serviço é do Ambiente Nacional para todas as UFs (chave
''' AN_ambiente); uma chave UF_ambiente, quando houver, tem precedência.
''' </summary>
Module WsUrls
    Friend Function BuscaURL(ByVal UF As String, ByVal Ambiente As String) As C_WebService.ListaUrl
        Dim Ini As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "RenlaTor.ini")
        Dim Endereco As String = INI_Ler(Ini, "WsUrls", UF & "_" & Ambiente).Trim
        If Endereco = "" Then Endereco = INI_Ler(Ini, "WsUrls", "AN_" & Ambiente).Trim
        Return New C_WebService.ListaUrl With {.NfeConsultaDest = Endereco, .tpAmb = Ambiente}
    End Function
End Module
