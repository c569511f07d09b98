''' <summary>
''' GestioneURL. Classe incapsulante la gestione dei contenuti Url e relativi ad essi.
''' N.B: (vi vanno inseriti tutti i metodi custom di gestione.)
''' </summary>
''' <remarks></remarks>
Public Class GestioneURL
    ''' <summary>
    ''' Oggetto Const.
    ''' </summary>
    ''' <remarks>
    ''' Delimitatore path.
    ''' </remarks>
    Private Const PATH_DELIMITER As String = "/"

    ''' <summary>
    ''' Oggetto Const.
    ''' </summary>
    ''' <remarks>
    ''' Riferimento a un livello superiore della gerarchia.
    ''' </remarks>
    Private Const LINK_UP As String = "../"
    ''' <summary>
    ''' RemoveFirstPathDelimiterFromRelativePath.
    ''' </summary>
    ''' <param name="relativeUri">Path relativo.</param>
    ''' <returns>Path manipolato.</returns>
    ''' <remarks>Metodo Private. Rimuove il delimitatore path dalla stringa
    ''' contenente il path relativo.</remarks>
    Private Shared Function RemoveFirstPathDelimiterFromRelativePath(ByVal relativeUri As String) As String
        ' Only one leading delimiter is removed, so "//a" becomes "/a"; a string without one,
        ' including an empty string, comes back unchanged.
        If relativeUri.StartsWith(PATH_DELIMITER) Then
            relativeUri = relativeUri.Remove(0, PATH_DELIMITER.Length)
        End If

        Return relativeUri
    End Function
    ''' <summary>
    ''' IncludePathDelimiter.
    ''' </summary>
    ''' <param name="uri">Risorsa di riferimento
    ''' (generalmente la servicesRoot).</param>
    ''' <returns>Path manipolato.</returns>
    ''' <remarks>Metodo Private. Include un delimitatore
    ''' al path passato.</remarks>
    Private Shared Function IncludePathDelimiter(ByVal uri As String) As String
        ' Controllo se non la contine gia.
        If Not uri.EndsWith(PATH_DELIMITER) Then ' Include il delimitatore.
            ' Appends exactly one delimiter when it is missing: "a" becomes "a/", "a/" stays as it
            ' is, and an empty string becomes "/".
            uri = uri + PATH_DELIMITER
        End If
        Return uri
    End Function

    ''' <summary>
    ''' CombinePath.
    ''' N.B: metodo public static
    ''' </summary>
    ''' <param name="components">Oggetti Relativi.</param>
    ''' <returns>Path relativo unico.</returns>
    ''' <remarks>
    ''' N.B: e possibile passare un numero variabile di argomenti,
    ''' quali oggetti relativi che saranno uniti in un unico path relativo.
    ''' </remarks>
    Public Shared Function CombinePath(ByVal ParamArray components As String()) As String
        ' Inizializzazione oggetto di ritorno.
        Dim relativePath As String = String.Empty
        ' Eventuali Pulizie da effettuare al path extra.
        For Each relativeFile As String In components
            ' Concateno il tutto.
            relativePath += IncludePathDelimiter(RemoveFirstPathDelimiterFromRelativePath(relativeFile))
        Next
        ' Each component loses one leading delimiter and gains a trailing one, so
        ' CombinePath("/x", "y") gives "x/y/". The result always ends with a delimiter, except
        ' that passing no components yields an empty string.
        Return relativePath
    End Function
    ''' <summary>
    ''' GetUri.
    ''' N.B: metodo public static
    ''' </summary>
    ''' <param name="servicesRoot">Servizio di riferimento.</param>
    ''' <param name="relativePath">Path relativo </param>
    ''' <returns>Uri Completa.</returns>
    ''' <remarks>
    ''' Concatena la risorsa di riferimento al path relativo
    ''' per la costruzione della Uri Completa.
    ''' </remarks>
    Public Shared Function GetUri(ByVal servicesRoot As String, ByVal relativePath As String) As String

        ' A well-formed absolute URI is returned untouched. Anything starting with the delimiter
        ' is excluded here, so it always goes on to be resolved against servicesRoot.
        If [System].Uri.IsWellFormedUriString(relativePath, UriKind.Absolute) AndAlso Not relativePath.StartsWith(PATH_DELIMITER) Then
            ' Restituisco la Uri assoluta.
            Return relativePath
        End If
        ' Caso particolare: nome della risorsa senza protocollo.
        If (Not relativePath.StartsWith([System].Uri.UriSchemeHttp)) AndAlso [System].Uri.IsWellFormedUriString([System].Uri.UriSchemeHttp + [System].Uri.SchemeDelimiter + relativePath, UriKind.Absolute) Then
            Return [System].Uri.UriSchemeHttp + [System].Uri.SchemeDelimiter + relativePath
        End If
        ' Controllo se il path relativo contiene un delimitatore.
        If relativePath.StartsWith(PATH_DELIMITER) Then
            ' Rimuovo il delimitatore relativo.
            relativePath = RemoveFirstPathDelimiterFromRelativePath(relativePath)

            ' A rooted path is turned into a parent reference because the base gets an extra
            ' "fakeRelativePath/" segment. With a root ending in segment "a", the base becomes
            ' ".../a/fakeRelativePath/", so "/app/x" becomes "../app/x" and resolves to
            ' ".../a/app/x", under servicesRoot rather than the host root.
            relativePath = relativePath.Insert(0, LINK_UP)
        End If
        ' Optimization per l'Uri assoluto.
        servicesRoot = CombinePath(servicesRoot, "fakeRelativePath")

        'Concatenazione delle uri.
        Return New [System].Uri(New [System].Uri(servicesRoot), relativePath).AbsoluteUri
    End Function
End Class
