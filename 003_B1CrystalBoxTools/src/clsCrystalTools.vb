Option Explicit On
Imports IXVINOR_GeneralServiceSettings.clsGeneralSetting.Logger
Imports IXVINOR_ClassLib
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Threading.Thread

#Region "clsParamsRPT"
''' <summary>Classe pour gérer tous les paramètres des fichiers RPT</summary>
Public Class clsParamsRPT

    ''' <summary>Les valeurs des paramètres RPT à mettre dans le fichier RPT avant exécution</summary>
    ''' <remarks>
    ''' Clé : Nom du paramètre
    ''' Valeur : Valeur du paramètre
    ''' </remarks>
    Public ReadOnly htParamsValue As New Hashtable()

    ''' <summary>Le code de l'export RPT</summary>
    Public ExportCode As String = ""

    ''' <summary>La connexion ADO à la base de données</summary>
    Private cnADO As ADODB.Connection

    ''' <summary>Créer une nouvelle instance de la classe ParamsRPT</summary>
    ''' <param name="pExportCode">Le code de l'export RPT pour pouvoir récupérer les paramètres associés</param>
    ''' <param name="pCn">La connexion ADO à la base de données</param>
    Sub New(pExportCode As String, pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub

    ''' <summary>Ajouter un paramètre RPT à la classe</summary>
    ''' <param name="pParam">Le nom du paramètre RPT</param>
    ''' <param name="pValue">La valeur du paramètre</param>
    Sub Add(pParam As String, pValue As String)
        ' Hashtable.Add throws if the parameter name is already present.
        htParamsValue.Add(pParam, pValue)
    End Sub

    ''' <summary>Retirer un paramètre RPT à la classe</summary>
    ''' <param name="pParam">Le nom du paramètre RPT</param>
    Sub Remove(pParam As String)
        htParamsValue.Remove(pParam)
    End Sub

    ''' <summary>Vider la classe de ces paramètres RPT</summary>
    Sub Clear()
        htParamsValue.Clear()
    End Sub

    ''' <summary>Récupérer la valeur d'un paramètre RPT</summary>
    ''' <param name="pParam">Le nom du paramètre RPT</param>
    ''' <returns>La valeur du paramètre</returns>
    Function GetValue(pParam As String) As String
        ' A name that is not in the table gives Nothing instead of an exception.
        Return CStr(htParamsValue.Item(pParam))
    End Function

    ''' <summary>Sauvegarder les paramètres RPT dans la base de données</summary>
    Friend Sub Save()
        Dim sProcName As String = "SaveParamsRPT (Export n°" & ExportCode & ") "
        Try
            If ExportCode <> "" Then
                Dim rs As New ADODB.Recordset
                ' Rows are replaced as a whole: every stored parameter of the export is
                ' deleted, then the current list is inserted. The subquery only matches an
                ' export code that exists in CRExports.
                Dim szQuery As String = "DELETE FROM ""CRParams"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = " & ExportCode & ")"
                AddLogForQuery(sProcName, szQuery, "IXVINOR_CrystalParams")
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                For Each key As String In htParamsValue.Keys
                    ' Single quotes are doubled to stay inside the SQL literal, e.g. O'Neil
                    ' becomes 'O''Neil'. ExportCode is inserted unquoted and must be numeric
                    ' text.
                    szQuery = "INSERT INTO ""CRParams""(""CRExportCode"", ""Params"", ""ParamsValues"") VALUES(" & ExportCode & ", '" & Replace(key, "'", "''") & "', '" & Replace(GetValue(key), "'", "''") & "')"
                    rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Next
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            ' Errors are shown in a message box and not rethrown. Callers cannot tell that the
            ' save stopped, possibly after the delete and before every insert ran.
            MsgBox("SaveParamsRPT : " & ex.Message)
        End Try
    End Sub

    ''' <summary>Charger les paramètres RPT à partir de la base de données</summary>
    Sub Load()
        Dim rs As New ADODB.Recordset
        Try
            ' The list is cleared first, so reloading replaces the content instead of hitting
            ' a duplicate key in Add.
            Clear()

            ' ExportCode is concatenated unquoted and must be numeric text.
            Dim szQuery As String = "SELECT * FROM ""CRParams"" WHERE ""CRExportCode"" = " & ExportCode
            rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            Do While Not rs.EOF
                Add(rs.Fields("Params").Value.ToString(), rs.Fields("ParamsValues").Value.ToString())
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            Throw New Exception("LoadParamsRPT : " & ex.Message)
        End Try
    End Sub
End Class

#End Region

#Region "clsReceivers"

''' <summary>Classe pour gérer tous les destinataires d'un export RPT</summary>
Public Class clsReceivers

    ''' <summary>La liste des destinataires / valeur des notifications</summary>
    Public ReadOnly htEmailsValues As New Hashtable()

    ''' <summary>Le code de l'export RPT</summary>
    Public ExportCode As String = ""

    ''' <summary>La connexion ADO à la base de données</summary>
    Private cnADO As ADODB.Connection

    ''' <summary>Créer une nouvelle instance de la classe Receivers</summary>
    ''' <param name="pExportCode">Le code de l'export RPT pour pouvoir récupérer les destinataires associés</param>
    ''' <param name="pCn">La connexion ADO à la base de données</param>
    Sub New(pExportCode As String, pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub

    ''' <summary>Ajouter un destinataire à la liste</summary>
    ''' <param name="pKey">L'adresse e-mail à ajouter ou le code d'utilisateur SAP.</param>
    ''' <param name="pNotifSAP">La notification SAP doit-elle être envoyée ?</param>
    ''' <param name="pNotifEmail">La notification email doit-elle être envoyée ?</param>
    ''' <param name="pNotifEmailCC">La notification email en CC doit-elle être envoyée ?</param>
    ''' <param name="pNotifEmailCCi">La notification email en CCi doit-elle être envoyée ?</param>
    Sub Add(pKey As String, pNotifSAP As Boolean, pNotifEmail As Boolean, pNotifEmailCC As Boolean, pNotifEmailCCi As Boolean)
        ' Each value holds the four flags as "1" or "0" joined by backslashes, in the order
        ' SAP, e-mail, CC, CCi. For example, SAP off, e-mail on, CC on and CCi off gives
        ' "0\1\1\0". The four getters below split on "\" and read indexes 0 to 3, so this
        ' order must not change. Hashtable.Add throws on a key that is already in the list.
        htEmailsValues.Add(pKey, IIf(pNotifSAP, "1", "0") + "\" + IIf(pNotifEmail, "1", "0") + "\" + IIf(pNotifEmailCC, "1", "0") + "\" + IIf(pNotifEmailCCi, "1", "0"))
    End Sub

    ''' <summary>Supprimer un destinataire de la liste</summary>
    ''' <param name="pKey">L'adresse e-mail ou le code d'utilisateur SAP à supprimer</param>
    Sub Remove(pKey As String)
        htEmailsValues.Remove(pKey)
    End Sub

    ''' <summary>Vide la liste des destinataires</summary>
    Sub Clear()
        htEmailsValues.Clear()
    End Sub

    ''' <summary>Récupérer la notification SAP d'un destinataire</summary>
    ''' <param name="pKey">Le destinataire</param>
    ''' <returns>Si la notification SAP doit-elle être envoyée</returns>
    Function GetNotifSAP(pKey As String) As String
        ' The value is split late-bound, so a key that is not in the list fails here on
        ' Nothing.
        Return htEmailsValues.Item(pKey).split("\")(0)
    End Function

    ''' <summary>Récupérer la notification email d'un destinataire</summary>
    ''' <param name="pKey">Le destinataire</param>
    ''' <returns>Si la notification email doit-elle être envoyée</returns>
    Function GetNotifEmail(pKey As String) As String
        Return htEmailsValues.Item(pKey).split("\")(1)
    End Function

    ''' <summary>Récupérer la notification email en cc d'un destinataire</summary>
    ''' <param name="pKey">Le destinataire</param>
    ''' <returns>Si la notification email en cc doit-elle être envoyée</returns>
    Function GetNotifEmailCC(pKey As String) As String
        Return htEmailsValues.Item(pKey).split("\")(2)
    End Function

    ''' <summary>Récupérer la notification email en cci d'un destinataire</summary>
    ''' <param name="pKey">Le destinataire</param>
    ''' <returns>Si la notification email en cci doit-elle être envoyée</returns>
    Function GetNotifEmailCCi(pKey As String) As String
        Return htEmailsValues.Item(pKey).split("\")(3)
    End Function

    ''' <summary>Sauvegarde les destinataires dans la base de données</summary>
    Friend Sub Save()
        Try
            If ExportCode <> "" Then
                Dim rs As New ADODB.Recordset
                Dim szQuery As String = "DELETE FROM ""CRUsers"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = " & ExportCode & ")"
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                For Each key As String In htEmailsValues.Keys
                    szQuery = "INSERT INTO ""CRUsers""(""CRExportCode"", " + IIf(key.Contains("@"), """E_Mail""", """UserSAP""") + ", ""NotifSAP"", ""NotifE_Mail"", ""NotifE_MailCC"", ""NotifE_MailCCi"") VALUES(" + ExportCode + ", '" + Replace(key, "'", "''") + "', " + GetNotifSAP(key) + ", " + GetNotifEmail(key) + ", " + GetNotifEmailCC(key) + ", " + GetNotifEmailCCi(key) + ")"
                    rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Next
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            ' As for the parameters, errors are only shown and never reach the caller.
            MsgBox("SaveParamsRPT : " & ex.Message)
        End Try
    End Sub

    ''' <summary>Charger les destinataires à partir de la base de données</summary>
    Sub Load()
        Dim rs As New ADODB.Recordset
        Try
            Clear()

            Dim szQuery As String = "SELECT * FROM ""CRUsers"" WHERE ""CRExportCode"" = " & ExportCode
            rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

            Dim key As String = ""
            Do While Not rs.EOF
                ' The SAP user code is preferred. The e-mail is used only when UserSAP is
                ' empty. A row with both empty throws and aborts the whole load.
                key = rs.Fields("UserSAP").Value.ToString()
                If key = "" Then
                    key = rs.Fields("E_Mail").Value.ToString()
                    If key = "" Then Throw New Exception("Destinataire bidon avec le code '" & rs.Fields("Code").Value.ToString() & "'")
                End If

                ' The notification fields are converted to Boolean when passed, then encoded
                ' again as "1" or "0" by Add.
                Add(key, rs.Fields("NotifSAP").Value, rs.Fields("NotifE_Mail").Value, rs.Fields("NotifE_MailCC").Value, rs.Fields("NotifE_MailCCi").Value)
                rs.MoveNext()
            Loop
            rs.Close()
        Catch ex As Exception
            If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
            Throw New Exception("LoadReceivers : " & ex.Message)
        End Try
    End Sub

End Class

#End Region

#Region "clsAttachments"

''' <summary>Classe pour gérer toutes les pièces jointes d'un export RPT</summary>
Public Class clsAttachments

    ''' <summary>La liste des pièces jointes à envoyer</summary>
    Public ReadOnly lAttachments As New List(Of String)

    ''' <summary>Le code de l'export RPT</summary>
    Public ExportCode As String = ""

    ''' <summary>La connexion ADO à la base de données</summary>
    Private cnADO As ADODB.Connection

    ''' <summary>Créer une nouvelle instance de la classe Attachments</summary>
    ''' <param name="pExportCode">Le code de l'export RPT pour pouvoir récupérer les pièces jointes associées</param>
    ''' <param name="pCn">La connexion ADO à la base de données</param>
    Sub New(pExportCode As String, pCn As ADODB.Connection)
        ExportCode = pExportCode
        cnADO = pCn
    End Sub

    ''' <summary>Ajouter d'une pièce jointe à la liste</summary>
    ''' <param name="pFilePath">Le chemin d'accès au fichier à envoyer par mail.</param>
    Sub Add(pFilePath As String)
        ' Paths whose file does not exist when added are dropped silently. Load therefore
        ' skips rows for missing files, and the next Save removes those rows from the
        ' database.
        If Not File.Exists(pFilePath) Then Exit Sub

        lAttachments.Add(pFilePath)
    End Sub

    ''' <summary>Supprimer une pièce jointe de la liste</summary>
    ''' <param name="pFilePath">Le chemin d'accès au fichier à supprimer</param>
    Sub Remove(pFilePath As String)
        lAttachments.Remove(pFilePath)
    End Sub

    ''' <summary>Vide la liste des pièces jointes</summary>
    Sub Clear()
        lAttachments.Clear()
    End Sub

    ''' <summary>Sauvegarde les pièces jointes dans la base de données</summary>
    Friend Sub Save()
        Try
            If ExportCode <> "" Then
                Dim rs As New ADODB.Recordset
                Dim szQuery As String = "DELETE FROM ""CRAttachments"" WHERE ""CRExportCode"" = (SELECT ""Code"" FROM ""CRExports"" WHERE ""Code"" = " & ExportCode & ")"
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                For Each FilePath As String In lAttachments
                    szQuery = "INSERT INTO ""CRAttachments""(""CRExportCode"", ""FilePath"") VALUES(" & ExportCode & ", '" & Replace(FilePath, "'", "''") & "')"
                    rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Next
            Else
                Throw New Exception("Le code de l'export est vide !")
            End If
        Catch ex As Exception
            MsgBox("SaveAttachments : " & ex.Message)
        End Try
    End Sub

    ''' <summary>Charge les pièces jointes à partir de la base de données</summary>
    Sub Load()
        Dim sProcName As String = "LoadReceivers (Export n°" & ExportCode & ")"
        Dim rs As New ADODB.Recordset
        Try
            Clear()

            Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT * FROM ""CRAttachments"" WHERE ""CRExportCode"" = " & ExportCode, cnADO, "")
            For Each row As DataRow In dt.Rows
                Add(row("FilePath"))
            Next

        Catch ex As Exception
            Throw New Exception("LoadReceivers : " & ex.Message)
        End Try
    End Sub

End Class

#End Region

#Region "clsFileRPT"

''' <summary>La classe pour gérer les fichiers RPT</summary>
Public Class clsFileRPT

    ''' <summary>Le code du fichier RPT</summary>
    Public ReadOnly Code As String

    ''' <summary>Le chemin vers le fichier RPT</summary>
    Public Path As String

    ''' <summary>Le code de la tâche d'exécutables associée</summary>
    Public TaskCode As String

    ''' <summary>La connexion à la base de données</summary>
    Private cnADO As ADODB.Connection

    ''' <summary>Mode d'exécution : Silen / Debug / Popup</summary>
    Private ExecMode As objets.enExecMode

    ''' <summary>Créer une nouvelle instance de la classe FileRPT</summary>
    ''' <param name="pCode">Le code du fichier à charger</param>
    ''' <param name="pCn">La connxion à la base de données</param>
    ''' <param name="pExecMode">Le mode d'exécution des traitements</param>
    Sub New(pCode As String, ByRef pCn As ADODB.Connection, pExecMode As objets.enExecMode)
        ' Code is read-only after construction, and an empty Code means the file is not yet in
        ' the database. Save returns the new code but does not change this instance.
        Code = pCode
        cnADO = pCn
        ExecMode = pExecMode
    End Sub

    ''' <summary>Sauvegarder le fichier RPT dans la base de données</summary>
    ''' <returns>Le code du fichier créé</returns>
    Public Function Save() As Integer
        Try
            Dim rs As New ADODB.Recordset
            Dim szQuery As String = ""
            Dim szQuery2 As String = ""
            ' With an empty Path nothing is written and the function returns 0, the Integer
            ' default. It also returns 0 after an error shown in the message box.
            If Path <> "" Then
                If Code = "" Then
                    szQuery = "INSERT INTO ""CRFiles""(""TaskCode"", ""Name"") "
                    szQuery &= "VALUES(" & TaskCode & ", '" & objets.StrClean(Path, False) & "')"

                    'Récupérer le code
                    szQuery2 = "SELECT MAX(""Code"") AS ""MaxCode"" FROM ""CRFiles"" WHERE ""TaskCode"" = " & TaskCode
                Else
                    szQuery = "UPDATE ""CRFiles"" SET ""Name"" = '" & objets.StrClean(Path, False) & "' WHERE ""Code"" = " & Code
                End If

                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                'Récupérer le code si c'est un nouveau fichier
                If Code = "" Then
                    rs.Open(szQuery2, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                    Dim MaxCode As Integer = rs.Fields("MaxCode").Value
                    rs.Close()
                    Return MaxCode
                Else
                    ' The string code is converted to Integer on return, so Code must hold
                    ' digits.
                    Return Code
                End If
            End If
        Catch ex As Exception
            MsgBox("SaveFileRPT : " & ex.Message)
        End Try
    End Function

    ''' <summary>Supprimer le RPT de la base de données</summary>
    Public Sub Remove()
        Dim rs As New ADODB.Recordset
        Try
            If Code <> "" Then
                Dim szQuery As String = "DELETE FROM ""CRFiles"" WHERE ""Code"" = " & Code
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Else
                Throw New Exception("Le code du fichier RPT est vide !")
            End If
        Catch ex As Exception
            MsgBox("RemoveFileRPT : " & ex.Message)
        End Try
    End Sub

    ''' <summary>Charger le RPT à partir de la base de données</summary>
    Public Sub Load()
        Dim rs As New ADODB.Recordset
        Try

            ' With an empty Code, Load does nothing and Path and TaskCode keep their current
            ' values.
            If Code <> "" Then
                Dim szQuery As String = "SELECT * FROM ""CRFiles"" WHERE ""Code"" = " & Code
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)

                ' No row for this code means the file was removed or never saved.
                If rs.EOF Then
                    rs.Close()
                    Throw New Exception("La fichier RPT n'est pas dans la base de données !")
                End If

                Path = rs.Fields("Name").Value.ToString()
                TaskCode = rs.Fields("TaskCode").Value.ToString()
                rs.Close()
            End If
        Catch ex As Exception
            Throw New Exception("LoadFileRPT : " & ex.Message)
        End Try
    End Sub

    ''' <summary>Exécuter l'ensemble des exports du fichier</summary>
    Sub Execute()
        Dim sProcName As String = "ExecuteFile (" & Code & " - " & Path & ") "
        Dim rs As New ADODB.Recordset
        Try
            If Code <> "" Then
                AddLog(sProcName, "Exécution des exports", En_LogDetail.logDetail_4)
                ' Exports referenced by any row in Sequences are left out of this run. The IS
                ' NOT NULL filter matters because in SQL, NOT IN against a list containing
                ' NULL is never true, so one NULL would skip every export.
                Dim szQuery As String = "SELECT ""Code"" FROM ""CRExports"" WHERE ""CRFileCode"" = " & Code & " AND ""Code"" NOT IN (SELECT DISTINCT ""CRExportCode"" FROM ""Sequences"" WHERE ""CRExportCode"" IS NOT NULL)"
                AddLogForQuery(sProcName, szQuery, "IXVINOR_CrystalParams")
                rs.Open(szQuery, cnADO, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
                Do While Not rs.EOF
                    Dim ExportCode As String = rs.Fields("Code").Value.ToString
                    AddLog(sProcName, "Récupération de l'export n°" & ExportCode, En_LogDetail.logDetail_4)
                    Dim Export As New clsExport(ExportCode, cnADO, ExecMode)
                    ' Load sits outside the inner Try, so a load failure always stops the
                    ' remaining exports, whatever the execution mode.
                    Export.Load()
                    Try
                        AddLog(sProcName, "Exécution de l'export n°" & ExportCode & " (" & Export.Name & ")", En_LogDetail.logDetail_3)
                        Export.Execute()
                    Catch ex As Exception
                        ' The code is read again from the current row. It is the same value as
                        ' ExportCode.
                        AddLog(sProcName, "Erreur lors de l'exécution de l'export n°" & rs.Fields("Code").Value.ToString & " : " & ex.Message & ex.StackTrace, En_LogDetail.logDetail_1_Minimal)
                        ' In silent mode the first failing export ends the loop and the error
                        ' goes to the outer handler. In the other modes the error is only
                        ' logged and the next export still runs.
                        If ExecMode = objets.enExecMode.ExecMode_Silent Then Throw
                    End Try
                    rs.MoveNext()
                Loop
                rs.Close()
            Else
                Throw New Exception("Vous ne pouvez pas exécuter ce fichier car il n'est pas enregistré dans la base de données.")
            End If
            ' The COM recordset is released on both the success path and the error path.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
        Catch ex As Exception
            AddLog(sProcName, "Erreur lors de l'exécution du fichier n°" & Code & " : " & ex.Message & ex.StackTrace, En_LogDetail.logDetail_1_Minimal)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
            rs = Nothing
            ' A new exception is thrown with the message and stack trace as text. The original
            ' exception is not attached to it.
            Throw New Exception("ExecuteFile : " & ex.Message & vbNewLine & ex.StackTrace)
        End Try
    End Sub

End Class

#End Region
