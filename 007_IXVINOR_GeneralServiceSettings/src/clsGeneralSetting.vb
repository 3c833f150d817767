Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Paramétrage général du service : la liste des connexions aux bases SAP (gardée en XML dans la
''' table "Cnx") et le niveau de détail du journal. Les mots de passe sont stockés cryptés avec Key.
''' </summary>
Public Class clsGeneralSetting

    ''' <summary>Clé de cryptage des mots de passe</summary>
    Public Shared Key As String = ""

    ''' <summary>Niveau de détail du journal (valeur de Logger.En_LogDetail)</summary>
    Public LogLevel As Integer = Logger.En_LogDetail.Errors
    Public DataBases As New List(Of DataBaseSettings)

    Public Shared Function FromXML(ByVal pXML As String) As clsGeneralSetting
        Using oReader As New StringReader(pXML)
            Return CType(New XmlSerializer(GetType(clsGeneralSetting)).Deserialize(oReader), clsGeneralSetting)
        End Using
    End Function

    Public Function ToXML() As String
        Using oWriter As New StringWriter()
            Call New XmlSerializer(GetType(clsGeneralSetting)).Serialize(oWriter, Me)
            Return oWriter.ToString()
        End Using
    End Function

    Public ReadOnly Property DBCount As Integer
        Get
            Return DataBases.Count
        End Get
    End Property

    Public Function DBItem(ByVal pIndex As Integer) As DataBaseSettings
        Return DataBases(pIndex)
    End Function

    Public Function DBItem(ByVal pName As String) As DataBaseSettings
        Dim oDB As DataBaseSettings = DataBases.Find(Function(d) d.name = pName)
        If oDB Is Nothing Then Throw New Exception("La connexion '" & pName & "' n'est pas paramétrée")
        Return oDB
    End Function

    Public Function getLogger() As Logger
        Logger.Level = CType(LogLevel, Logger.En_LogDetail)
        Return New Logger()
    End Function

    ''' <summary>
    ''' Une connexion : P_SERVEUR_* pour la base de la société (et sa connexion DI API),
    ''' S_SERVEUR_* pour la connexion de lecture déportée.
    ''' </summary>
    Public Class DataBaseSettings

        Public name As String = ""

        Public P_SERVEUR_Name As String = ""
        ''' <summary>Type de serveur au sens de SAPbobsCOM.BoDataServerTypes sans "dst_" (HANADB, MSSQL2012...)</summary>
        Public P_SERVEUR_Type As String = ""
        Public P_SERVEUR_DB As String = ""
        Public P_SERVEUR_AuthWin As Boolean = False
        Public P_SERVEUR_Login As String = ""
        Public P_SERVEUR_PassCrypt As String = ""
        ''' <summary>Utilisateur SAP Business One de la connexion DI API</summary>
        Public P_SBO_User As String = ""
        Public P_SBO_PassCrypt As String = ""

        Public S_SERVEUR_Activated As Boolean = False
        ''' <summary>"HANA" ou "MSSQL"</summary>
        Public S_SERVEUR_Type As String = ""
        Public S_SERVEUR_Name As String = ""
        Public S_SERVEUR_AuthWin As Boolean = False
        Public S_SERVEUR_Login As String = ""
        Public S_SERVEUR_PassCrypt As String = ""

        <XmlIgnore> Public Property P_SERVEUR_Pass As String
            Get
                Return IXVINOR_ClassLib.Objets.StrDecrypt(P_SERVEUR_PassCrypt, Key, False)
            End Get
            Set(value As String)
                P_SERVEUR_PassCrypt = IXVINOR_ClassLib.Objets.StrCrypt(value, Key)
            End Set
        End Property

        <XmlIgnore> Public Property P_SBO_Pass As String
            Get
                Return IXVINOR_ClassLib.Objets.StrDecrypt(P_SBO_PassCrypt, Key, False)
            End Get
            Set(value As String)
                P_SBO_PassCrypt = IXVINOR_ClassLib.Objets.StrCrypt(value, Key)
            End Set
        End Property

        <XmlIgnore> Public Property S_SERVEUR_Pass As String
            Get
                Return IXVINOR_ClassLib.Objets.StrDecrypt(S_SERVEUR_PassCrypt, Key, False)
            End Get
            Set(value As String)
                S_SERVEUR_PassCrypt = IXVINOR_ClassLib.Objets.StrCrypt(value, Key)
            End Set
        End Property

        ''' <summary>
        ''' Renseigne pCompany (une nouvelle Company si Nothing) avec cette connexion et, si pConnect,
        ''' la connecte : un échec lève une exception avec le message de la DI API.
        ''' </summary>
        Public Function GetDICompany(ByVal pCompany As SAPbobsCOM.Company, ByVal pConnect As Boolean) As SAPbobsCOM.Company
            Dim oComp As SAPbobsCOM.Company = If(pCompany, New SAPbobsCOM.Company)
            oComp.Server = P_SERVEUR_Name
            oComp.DbServerType = [Enum].Parse(GetType(SAPbobsCOM.BoDataServerTypes), "dst_" & P_SERVEUR_Type)
            oComp.CompanyDB = P_SERVEUR_DB
            oComp.UserName = P_SBO_User
            oComp.Password = P_SBO_Pass
            oComp.DbUserName = P_SERVEUR_Login
            oComp.DbPassword = P_SERVEUR_Pass
            oComp.UseTrusted = P_SERVEUR_AuthWin
            If pConnect AndAlso oComp.Connect() <> 0 Then Throw New Exception(oComp.GetLastErrorDescription())
            Return oComp
        End Function

    End Class

    ''' <summary>
    ''' Journal de l'application : un fichier "<application>.log" dans le répertoire temporaire, où
    ''' n'est écrit que ce qui ne dépasse pas le niveau de détail paramétré.
    ''' </summary>
    Public Class Logger

        ''' <summary>
        ''' Une seule échelle de détail ; les noms d'un même niveau partagent sa valeur.
        ''' </summary>
        Public Enum En_LogDetail
            Errors = 1
            IXVINOR_Errors = 1
            logDetail_1_Minimal = 1
            Error_ = 1
            UserInfo = 2
            tLOW = 2
            Info = 2
            Detail = 3
            IXVINOR_Details = 3
            tMEDIUM = 3
            logDetail_3 = 3
            Bavard = 3
            Verbose = 4
            IXVINOR_Verbose = 4
            tNORMAL = 4
            logDetail_4 = 4
            Debug = 4
            VeryVerbose = 5
            IXVINOR_Debug = 5
            tFULL = 5
            VeryVeryVerbose = 6
            IXVINOR_SQLQuery = 6
        End Enum

        Private Shared ReadOnly _Lock As New Object
        Private Shared ReadOnly _LogFile As String = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) & ".log")
        ''' <summary>Niveau de détail paramétré, fixé par getLogger</summary>
        Friend Shared Level As En_LogDetail = En_LogDetail.Errors

        Public Sub AddLog(ByVal pMessage As String, ByVal pLevel As En_LogDetail)
            Write(pMessage, pLevel)
        End Sub

        ''' <summary>Appelée telle quelle par les fichiers qui importent Logger</summary>
        Public Shared Sub AddLog(ByVal pPrefixLog As String, ByVal pMessage As String, ByVal pLevel As En_LogDetail)
            Write(pPrefixLog & pMessage, pLevel)
        End Sub

        Private Shared Sub Write(ByVal pMessage As String, ByVal pLevel As En_LogDetail)
            If pLevel > Level Then Exit Sub
            ' Les tâches peuvent tourner dans des threads : une écriture à la fois
            SyncLock _Lock
                File.AppendAllText(_LogFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & CInt(pLevel) & "] " & pMessage & vbCrLf)
            End SyncLock
        End Sub

    End Class

End Class
