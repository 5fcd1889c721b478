Imports System.IO
Imports System.Configuration
Imports System
Imports System.ServiceModel
Imports System.Web
''' <summary>
''' All state is shared. Init must run before ValiditaCodice or the Cached functions, otherwise the
''' fields are Nothing and those calls throw.
''' </summary>
Public Class GestoreControlliNew
    Private Shared cods As DBCodici
    Private Shared idSettByGG As DBIdSettimanaByGG
    Private Shared settMese As DBSettimanaMese
    Private Shared alternativeBasePath As String
    ' le cache delle settimane sono condivise tra le richieste concorrenti
    Private Shared ReadOnly bloccoCache As New Object

    Public Shared Sub Init()
        LoadCodici(String.Empty)
    End Sub

    Public Shared Sub Init(basePath As String)
        LoadCodici(basePath)
    End Sub

    ''' <summary>
    ''' Term expects the three fields to be set by a completed Init.
    ''' </summary>
    Public Shared Sub Term()
        cods.Clear()
        cods = Nothing
        idSettByGG.Clear()
        idSettByGG = Nothing
        settMese.Clear()
        settMese = Nothing
    End Sub

    ''' <summary>
    ''' Any error is raised again to the caller of Init. The week caches are rebuilt only after
    ''' the XML loads.
    ''' </summary>
    Private Shared Function LoadCodici(basePath As String) As Boolean
        Dim result As Boolean = False

        Try
            If Not cods Is Nothing Then
                cods.Clear()
                cods = Nothing
            End If
            cods = New DBCodici()

            Dim doc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            doc.XmlResolver = Nothing

            ' This must be set before ResolveFileUrl, which reads it. An empty value falls through
            ' to the configuration lookup.
            alternativeBasePath = basePath
            doc.Load(ResolveFileUrl("ValoriCodificati", "Controlli\XML\Codici.xml"))
            Dim nodiCodici As System.Xml.XmlNodeList = doc.SelectNodes("//CODICI")
            ' Zero or several CODICI elements leave the table empty, so every code check returns
            ' 9.
            If nodiCodici.Count = 1 Then
                Dim nodoCodici As System.Xml.XmlNode = nodiCodici(0)
                For Each nodoTabella As System.Xml.XmlNode In nodoCodici.ChildNodes
                    If nodoTabella.NodeType = Xml.XmlNodeType.Element Then
                        cods.AddCodice(New Codice(nodoTabella))
                    End If
                Next
            End If

            If Not idSettByGG Is Nothing Then
                idSettByGG.Clear()
                idSettByGG = Nothing
            End If
            idSettByGG = New DBIdSettimanaByGG()

            If Not settMese Is Nothing Then
                settMese.Clear()
                settMese = Nothing
            End If
            settMese = New DBSettimanaMese()

            result = True
        Catch ex As Exception
            Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        End Try
        Return result
    End Function

    Public Shared Function ValiditaCodice(ByVal TipoCodice As String, ByVal codice As String, ByVal AnnoMese As String, Optional ByVal attributo As String = "") As Integer
        Return cods.ValiditaCodiceNew(TipoCodice, codice, AnnoMese, attributo)
    End Function

    Public Shared Function DescrizioneCodice(ByVal TipoCodice As String, ByVal codice As String, ByVal Data As String) As String
        Return cods.DescrizioneCodice(TipoCodice, codice, Data)
    End Function

    Public Shared Function CachedIdSettimanaByGG(pGiorno As Integer, pAnnoMese As String) As IdSettimanaByGG
        SyncLock bloccoCache
            If idSettByGG.HasItem(pGiorno, pAnnoMese) Then
                Return idSettByGG.Item(pGiorno, pAnnoMese)
            End If
            Return idSettByGG.AddItemAndReturnIt(New IdSettimanaByGG(pGiorno, pAnnoMese))
        End SyncLock
    End Function
    Public Shared Function CachedSettimanaMese(IdSettimana As Integer, AnnoMese As String) As SettimanaMese
        SyncLock bloccoCache
            If settMese.HasItem(IdSettimana, AnnoMese) Then
                Return settMese.Item(IdSettimana, AnnoMese)
            End If
            Return settMese.AddItemAndReturnIt(New SettimanaMese(IdSettimana, AnnoMese))
        End SyncLock
    End Function

    ''' <summary>
    ''' Precedence is: explicit base path, then web app setting, then WCF setting, then application
    ''' directory. In the two configuration branches PathRelativo is not used, so the setting must
    ''' hold the full file path.
    ''' </summary>
    Private Shared Function ResolveFileUrl(ChiaveFileConfigurazione As String, PathRelativo As String) As String
        Dim result As String = String.Empty

        If Not String.IsNullOrEmpty(alternativeBasePath) Then
            result = Path.Combine(alternativeBasePath, PathRelativo)
        ElseIf Not HttpRuntime.AppDomainAppId Is Nothing Then
            '.config for web applications is in the web.config (also if library is referenced by a winforms application)
            'FILES CONTAINING VALID CODES AND TREE LISTS ARE IN THE 'cons' FOLDER
            result = ConfigurationManager.AppSettings.Get(ChiaveFileConfigurazione)
        ElseIf Not OperationContext.Current Is Nothing Then
            '.config for wcf services applications is in the web.config (also if library is referenced by a winforms application)
            'FILES CONTAINING VALID CODES AND TREE LISTS ARE IN THE 'cons' FOLDER
            result = ConfigurationManager.AppSettings.Get(ChiaveFileConfigurazione)
        Else
            '.config for winforms applications is in the main application .config (assuming not referenced from aonother web application)
            '(the project is referenced in a project resided in the same solutiion or directly in a remote solution)
            result = IIf(AppDomain.CurrentDomain.RelativeSearchPath Is Nothing, AppDomain.CurrentDomain.BaseDirectory, AppDomain.CurrentDomain.RelativeSearchPath)
            result = Path.Combine(result, PathRelativo)
        End If

        Return result
    End Function

End Class
