' Saves and restores the position, size and state of SAP Business One forms, loads forms and
' plug-in extensions, prunes a business partner's discount groups, and reads or writes the SQL
' login. FormSaveSettings stores a form's values under its TypeEx, or under a forced key, in the
' FormsStates and FormsSettings sections of either the global or the local setting store.
' FormLoadSettings applies them to an open form, and FormXMLLoadSettings applies them to form XML
' before the form is created, so key names such as Key.X, Key.W and Key.client_W must match on
' both sides. LoadExtension copies an extension's files into a per-application folder and creates
' the extension in its own AppDomain. SQLLogin picks registry or database storage from
' SQLSaveMode.
Imports System.Runtime.InteropServices
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Windows.Forms
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Imports System.Security.Cryptography
Imports System.Threading

Imports System.IO
Imports System.Xml

Partial Public Class SBOTools

    ''' <summary>
    ''' Indentation used by ShowMenuItem. It starts as Nothing, which concatenates as empty, gains
    ''' two spaces per level entered and loses them on exit, so a full walk leaves it at its
    ''' starting length.
    ''' </summary>
    Private Shared tmpLevel As String

    Public Shared Sub FormSaveSettings(ByVal pAppName As String, ByVal pFormUID As String, Optional ByVal pOnlyIfNotCentered As Boolean = True, Optional ByVal pSaveInGlobal As Boolean = False, Optional ByVal pForceKeyName As String = "")

        Dim iDesktopWidth As Integer = SBOapp.Desktop.Width
        Dim iDesktopHeight As Integer = SBOapp.Desktop.Height
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim sTypeEx As String = oForm.TypeEx
        ' An empty pForceKeyName keys the settings by TypeEx, so all forms of one type share one
        ' set of saved values; a forced key keeps them apart.
        Dim sKey As String = IIf(pForceKeyName = "", sTypeEx, pForceKeyName)
        Dim iWidth As Integer = oForm.Width
        Dim iHeight As Integer = oForm.Height
        Dim iClientWidth As Integer = oForm.ClientWidth
        Dim iClientHeight As Integer = oForm.ClientHeight
        Dim iLeft As Integer = oForm.Left
        Dim iTop As Integer = oForm.Top
        ' Top-left that would centre the form. For example, a desktop 1280 wide and a form 600
        ' wide give 340; with 1281 the result is 340.5, and CInt rounds halves to even, giving
        ' 340.
        Dim iCenterLeft As Integer = CInt((iDesktopWidth - iWidth) / 2)
        Dim iCenterTop As Integer = CInt((iDesktopHeight - iHeight) / 2)
        ' Both coordinates must match exactly. FormLoadSettings uses the same formula, so a form
        ' left at its centred default counts as centred; with pOnlyIfNotCentered its position is
        ' then not stored, and it stays centred on later loads even if the desktop size changes.
        Dim bCentered As Boolean = (iLeft = iCenterLeft) And (iTop = iCenterTop)

        ' A minimized form saves nothing, so the last non-minimized values stay in the store.
        If oForm.State <> SAPbouiCOM.BoFormStateEnum.fs_Minimized Then

            If pSaveInGlobal Then

                ' The state is stored as its integer value. The load side only tests whether it
                ' differs from fs_Restore, so any stored state other than restore reopens the form
                ' maximized.
                GlobalSaveSetting(pAppName, "FormsStates", sKey, CInt(oForm.State), Nothing)
                ' A maximized form's geometry is skipped, which keeps the last restored size for
                ' the next unmaximized opening. Client sizes are saved too, for
                ' FormXMLLoadSettings when the XML has only client attributes.
                If oForm.State <> SAPbouiCOM.BoFormStateEnum.fs_Maximized AndAlso (Not pOnlyIfNotCentered OrElse Not bCentered) Then
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".X", iLeft, Nothing)
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".Y", iTop, Nothing)
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".W", iWidth, Nothing)
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".H", iHeight, Nothing)
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".client_W", iClientWidth, Nothing)
                    GlobalSaveSetting(pAppName, "FormsSettings", sKey & ".client_H", iClientHeight, Nothing)
                End If

            Else

                ' Same keys as the global branch, but in the local store. The stores are separate,
                ' so loading must make the same global/local choice to find these values.
                LocalSaveSetting(pAppName, "FormsStates", sKey, CInt(oForm.State))
                If oForm.State <> SAPbouiCOM.BoFormStateEnum.fs_Maximized Then
                    If Not pOnlyIfNotCentered OrElse Not bCentered Then
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".X", iLeft)
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".Y", iTop)
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".W", iWidth)
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".H", iHeight)
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".client_W", iClientWidth)
                        LocalSaveSetting(pAppName, "FormsSettings", sKey & ".client_H", iClientHeight)
                    End If
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Applies saved state, position and size to an already-open form. The defaults passed to each
    ''' getter are used when nothing is stored: the form's current size, and either the centred
    ''' position or 0,0.
    ''' </summary>
    Public Shared Sub FormLoadSettings(ByVal pAppName As String, ByVal pFormUID As String, Optional ByVal pCenterByDefault As Boolean = True, Optional ByVal pLoadFromGlobal As Boolean = False, Optional ByVal pForceKeyName As String = "")

        Dim iDesktopWidth As Integer = SBOapp.Desktop.Width
        Dim iDesktopHeight As Integer = SBOapp.Desktop.Height
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Dim sTypeEx As String = oForm.TypeEx
        Dim sKey As String = IIf(pForceKeyName = "", sTypeEx, pForceKeyName)
        Dim iWidth As Integer = oForm.Width
        Dim iHeight As Integer = oForm.Height
        ' These are never assigned and so stay 0. With pCenterByDefault False, a form without a
        ' saved position goes to the desktop's top-left corner.
        Dim iDefaultLeft As Integer
        Dim iDefaultTop As Integer
        Dim iCenterLeft As Integer = CInt((iDesktopWidth - iWidth) / 2)
        Dim iCenterTop As Integer = CInt((iDesktopHeight - iHeight) / 2)

        If pLoadFromGlobal Then

            ' A stored non-restore state only maximizes the form; no position or size is applied.
            If GlobalGetSetting(pAppName, "FormsStates", sKey, SAPbouiCOM.BoFormStateEnum.fs_Restore, Nothing) <> SAPbouiCOM.BoFormStateEnum.fs_Restore Then
                oForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized
            Else
                If pCenterByDefault Then
                    oForm.Left = CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".X", iCenterLeft, Nothing))
                    oForm.Top = CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iCenterTop, Nothing))
                Else
                    oForm.Left = CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".X", iDefaultLeft, Nothing))
                    oForm.Top = CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iDefaultTop, Nothing))
                End If
                ' Only sizable forms are resized; other forms are only moved.
                If oForm.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
                    UI.Forms.Resize(oForm, CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".W", iWidth, Nothing)), CInt(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".H", iHeight, Nothing)))
                End If
            End If

        ElseIf LocalGetSetting(pAppName, "FormsStates", sKey, SAPbouiCOM.BoFormStateEnum.fs_Restore) <> SAPbouiCOM.BoFormStateEnum.fs_Restore Then

            ' Local store: the same rule as the global branch, where any state other than
            ' fs_Restore maximizes.
            oForm.State = SAPbouiCOM.BoFormStateEnum.fs_Maximized

        Else

            If pCenterByDefault Then
                oForm.Left = CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".X", iCenterLeft))
                oForm.Top = CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iCenterTop))
            Else
                oForm.Left = CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".X", iDefaultLeft))
                oForm.Top = CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iDefaultTop))
            End If
            If oForm.BorderStyle = SAPbouiCOM.BoFormBorderStyle.fbs_Sizable Then
                UI.Forms.Resize(oForm, CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".W", iWidth)), CInt(LocalGetSetting(pAppName, "FormsSettings", sKey & ".H", iHeight)))
            End If

        End If

        ' Called on every path, including the maximize ones, so the correction applies wherever
        ' the values came from.
        UI.Forms.CorrigeFormSize(oForm)

    End Sub

    ''' <summary>
    ''' Rewrites position and size in form XML before the form exists, so it opens already in place;
    ''' pFormXML is edited in place and no maximized state is set. Every XPath assumes a single form
    ''' under /Application/forms/action with left, top and BorderStyle attributes present.
    ''' </summary>
    Public Shared Sub FormXMLLoadSettings(ByVal pAppName As String, ByRef pFormXML As XmlDocument, Optional ByVal pCenterByDefault As Boolean = True, Optional ByVal pLoadFromGlobal As Boolean = False, Optional ByVal pForceKeyName As String = "")

        Dim iDesktopWidth As Integer = SBOapp.Desktop.Width
        Dim iDesktopHeight As Integer = SBOapp.Desktop.Height
        Dim sFormType As String = pFormXML.SelectSingleNode("/Application/forms/action/form/@FormType").Value
        Dim sKey As String = IIf(pForceKeyName = "", sFormType, pForceKeyName)
        Dim sPrefix As String = ""

        ' When the XML has no width attribute, sPrefix switches to the client_width/client_height
        ' attributes and to the matching keys, e.g. "Key.client_W" instead of "Key.W".
        If pFormXML.SelectSingleNode("/Application/forms/action/form/@width") Is Nothing Then
            sPrefix = "client_"
        End If

        Dim iWidth As Integer = CInt(pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "width").Value)
        Dim iHeight As Integer = CInt(pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "height").Value)
        Dim iDefaultLeft As Integer
        Dim iDefaultTop As Integer
        ' With sPrefix set to client_, the centre is computed from the client size taken from the
        ' XML.
        Dim iCenterLeft As Integer = CInt((iDesktopWidth - iWidth) / 2)
        Dim iCenterTop As Integer = CInt((iDesktopHeight - iHeight) / 2)

        If pLoadFromGlobal Then

            If pCenterByDefault Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".X", iCenterLeft, Nothing))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iCenterTop, Nothing))
            Else
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".X", iDefaultLeft, Nothing))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iDefaultTop, Nothing))
            End If
            ' BorderStyle is parsed as a number, and only the value 0 lets the stored size replace
            ' the XML size.
            If CDbl(pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value) = 0 Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "width").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & "." & sPrefix & "W", iWidth, Nothing))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "height").Value = CStr(GlobalGetSetting(pAppName, "FormsSettings", sKey & "." & sPrefix & "H", iHeight, Nothing))
            End If

        Else

            If pCenterByDefault Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & ".X", iCenterLeft))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iCenterTop))
            Else
                pFormXML.SelectSingleNode("/Application/forms/action/form/@left").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & ".X", iDefaultLeft))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@top").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & ".Y", iDefaultTop))
            End If
            ' Local store, with the same 0 check and the same prefixed keys as the global branch.
            If CDbl(pFormXML.SelectSingleNode("/Application/forms/action/form/@BorderStyle").Value) = 0 Then
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "width").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & "." & sPrefix & "W", iWidth))
                pFormXML.SelectSingleNode("/Application/forms/action/form/@" & sPrefix & "height").Value = CStr(LocalGetSetting(pAppName, "FormsSettings", sKey & "." & sPrefix & "H", iHeight))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes "1" or "0" into the existing visible attribute of the form element.
    ''' </summary>
    Public Shared Sub FormXMLSetVisible(ByRef pFormXML As XmlDocument, ByVal Visible As Boolean)

        If Visible Then
            pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "1"
        Else
            pFormXML.SelectSingleNode("/Application/forms/action/form/@visible").Value = "0"
        End If

    End Sub

    ''' <summary>
    ''' Runs FormLoader.Load on a worker thread and polls every 200 ms for at most 50 tries, so the
    ''' caller waits about 10 seconds at most.
    ''' </summary>
    Public Shared Function LoadFormWithSettings(ByVal pAppName As String, ByRef pFormXML As XmlDocument, Optional ByVal pForceKeyName As String = "") As SAPbouiCOM.Form

        Dim oLoader As New FormLoader
        Dim oThread As Thread
        Dim iTries As Integer = 50

        ' All loader fields are set before the thread starts, so Load sees them from its first
        ' step.
        oLoader.AppName = pAppName
        oLoader.ForceKeyName = pForceKeyName
        oLoader.XML = pFormXML

        oThread = New Thread(AddressOf oLoader.Load)
        oThread.Start()

        ' The loop ends early when the thread finishes. Once the tries run out, waiting stops and
        ' whatever oLoader.Form holds at that moment is returned.
        Do While oThread.IsAlive AndAlso iTries > 0
            Thread.Sleep(200)
            iTries -= 1
        Loop

        Return oLoader.Form

    End Function

    ''' <summary>
    ''' Deletes the partner's discount-group lines whose referenced item group, item property or
    ''' manufacturer has no row, and clears a "-1" default bank code. Only the oBP object is
    ''' modified; nothing is written to the database here.
    ''' </summary>
    Public Shared Sub CleanBP(ByRef oBP As SAPbobsCOM.BusinessPartners)

        Dim oRS As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim sSQL As String = ""

        ' Walks backwards so that deleting the current line does not shift the indexes still to be
        ' visited.
        For i As Integer = oBP.DiscountGroups.Count - 1 To 0 Step -1

            oBP.DiscountGroups.SetCurrentLine(i)

            ' Each query returns a row only if the referenced entry exists. For example, an
            ' item-group line with ObjectEntry 105 checks OITB for ItmsGrpCod 105.
            Select Case oBP.DiscountGroups.BaseObjectType
                Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboItemGroups
                    sSQL = "SELECT 1 FROM ""OITB"" WHERE ""ItmsGrpCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
                Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboItemProperties
                    sSQL = "SELECT 1 FROM ""OITG"" WHERE ""ItmsTypCod""=" & oBP.DiscountGroups.ObjectEntry.ToString
                Case SAPbobsCOM.DiscountGroupBaseObjectEnum.dgboManufacturer
                    sSQL = "SELECT 1 FROM ""OMRC"" WHERE ""FirmCode""=" & oBP.DiscountGroups.ObjectEntry.ToString
                ' Other base types are checked against OADM without a filter, so such lines are
                ' deleted only when that query returns no row.
                Case Else
                    sSQL = "SELECT 1 FROM ""OADM"""
            End Select

            oRS.DoQuery(sSQL)
            If oRS.EoF Then

                oBP.DiscountGroups.Delete()

            End If

        Next

        If oBP.DefaultBankCode.Trim = "-1" Then
            'il arrive que dans des certaines versions de SBO le champ BankCode ai une valeur inserer !!!
            oBP.DefaultBankCode = Nothing
        End If

        ' The single recordset is reused for every query and released once after the loop.
        Marshal.ReleaseComObject(oRS)

    End Sub

    ''' <summary>
    ''' Prepares a private copy of an extension's files and returns an instance created in a new
    ''' AppDomain and initialised with the UI and company objects. pAppName defaults to the product
    ''' name and pDefaultDirectory to the executable's folder.
    ''' </summary>
    Public Shared Function LoadExtension(ByVal pExtName As String, ByVal pInstanceName As String, Optional pAppName As String = Nothing, Optional pDefaultDirectory As String = Nothing) As clsExtensionBase

        Const SharedDirectoryName As String = "Shared"

        Dim sSpecialFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) ' Récupère le chemin vers C:\Users\<utilisateur>\Application Data\Roaming
        Dim sAppName As String = IIf(pAppName Is Nothing, My.Application.Info.ProductName, pAppName)
        Dim sDefaultDirectory As String = pDefaultDirectory : If sDefaultDirectory Is Nothing Then sDefaultDirectory = My.Application.Info.DirectoryPath

        Dim newAppDomainSetup As AppDomainSetup
        Dim newAppDomain As AppDomain
        Dim sAppDomainName As String

        Dim rootPath As String
        Dim destPath As String
        Dim ListFiles As Collection
        Dim xmlDocument As XmlDocument

        Dim sVersion As String
        Dim ExtensionInstance As clsExtensionBase

        Dim PathSQLServer As String
        Dim PathBoth As String

        sAppDomainName = pExtName
        ' Layout under roaming application data: root\x64\Shared\<ext> holds the shared cache, and
        ' root\x64\<app>\<ext> holds the copy that is actually loaded, so each application has its
        ' own copy. Folder names pass through CleanNomChamp.
        rootPath = sSpecialFolder & "\ZalteRen"
        rootPath &= "\x64"
        PathSQLServer = rootPath & "\" & SharedDirectoryName
        PathBoth = PathSQLServer & "\" & CleanNomChamp(pExtName)

        destPath = rootPath & "\" & CleanNomChamp(sAppName) & "\" & CleanNomChamp(pExtName)

        ' Missing folders are created before the cache updates write into them.
        If Not System.IO.Directory.Exists(rootPath) Then System.IO.Directory.CreateDirectory(rootPath)
        If Not System.IO.Directory.Exists(PathSQLServer) Then System.IO.Directory.CreateDirectory(PathSQLServer)
        If Not IO.Directory.Exists(PathBoth) Then System.IO.Directory.CreateDirectory(PathBoth)

        If Not System.IO.Directory.Exists(destPath) Then System.IO.Directory.CreateDirectory(destPath)

        ListFiles = New Collection
        xmlDocument = New XmlDocument
        Dim localFiles() As String

        'Récuperer la LastVersion et ListFiles (files + dependencies) de l'extension
        xmlDocument.Load(sDefaultDirectory & "\" & pExtName & ".ver.xml")
        ' <ext>.ver.xml must exist in the default directory and contain Extension/Version and
        ' Extension/FilesDependencies; otherwise Load or the node lookup throws.
        sVersion = xmlDocument.SelectSingleNode("//Extension/Version").InnerText

        ' Récupération de tous les fichiers dependencies indiqués dans VER.XML

        For Each oNode As XmlNode In xmlDocument.SelectSingleNode("//Extension/FilesDependencies").ChildNodes

            ' The Collection is keyed by the entry text, so Contains skips duplicates.
            ' Dependencies are keyed as written in the XML, while local files are keyed by full
            ' path.
            If Not ListFiles.Contains(oNode.InnerText) Then
                ListFiles.Add(oNode.InnerText, oNode.InnerText)
            End If

        Next

        ' Récupération de tous les fichiers DLL,INI,Reports... de l'extension
        localFiles = Directory.GetFiles(sDefaultDirectory, pExtName & "*.*")

        ' Takes every file matching "<ext>*.*" except the .ver.xml. For MyExt that means MyExt.dll
        ' and MyExt.ini, but also any MyExtOther.dll.
        For Each localFile As String In localFiles

            If Not localFile.Substring(localFile.LastIndexOf("\") + 1).EndsWith(".ver.xml") Then
                If Not ListFiles.Contains(localFile) Then
                    ListFiles.Add(localFile, localFile)
                End If

            End If
        Next

        'mettre à jours le cache local avec les fichiers de la dernière version
        VersionFilesLib.UpdateSharedDirectory(PathBoth, ListFiles, sVersion, Nothing, pExtName & ".ver.xml", True)
        ' The shared cache is refreshed first, then copied into destPath, so the DLL loaded below
        ' comes from the per-application copy.
        VersionFilesLib.UpdateLocalDirectory(PathBoth, destPath, Nothing)

        ' si on a deja une instance possible que l'on ai un domaine par extension , et si l'extension change de version
        ' => il faut fermer pour redemarrer SBO  et demander un reboot du serveur pour l'unloader
        newAppDomainSetup = New AppDomainSetup
        ' Setting ApplicationBase to destPath makes the new domain resolve the extension's
        ' dependencies from that copy.
        newAppDomainSetup.ApplicationBase = destPath
        newAppDomain = AppDomain.CreateDomain(sAppDomainName, AppDomain.CurrentDomain.Evidence, newAppDomainSetup)
        ' The type is named "<ext>.<instance>", e.g. MyExt.Main inside MyExt.dll, and the
        ' unwrapped object is used through clsExtensionBase.
        ExtensionInstance = newAppDomain.CreateInstanceFromAndUnwrap(destPath & "\" & pExtName & ".dll", pExtName & "." & pInstanceName)

        ' AppName and DefaultDirectory are set before init runs.
        ExtensionInstance.AppName = sAppName
        ExtensionInstance.DefaultDirectory = sDefaultDirectory

        ExtensionInstance.init(SBOapp, SBOcomp)

        Return ExtensionInstance

    End Function

    ''' <summary>
    ''' Returns True only when the current user's SUPERUSER column reads "Y". It returns False when
    ''' there is no row for the user or when any exception occurs.
    ''' </summary>
    Public Shared Function IsSuperUser() As Boolean

        Dim bResult As Boolean

        Try
            Dim rs As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The user name passes through StrClean before being placed inside the quoted literal.
            rs.DoQuery("SELECT ""SUPERUSER""  from ""OUSR"" where ""USER_CODE""='" & StrClean(SBOcomp.UserName, False) & "'")
            bResult = If(rs.EoF,
                    False,
                    (rs.Fields.Item(0).Value.ToString = "Y")
                )
            Marshal.ReleaseComObject(rs)

        Catch ex As Exception

            bResult = False

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Visits each entry of SBOapp.Menus by index and descends through ShowMenuItem. A failure on
    ''' one entry is swallowed, so the walk continues with the next.
    ''' </summary>
    Public Shared Sub ShowMenus()

        For i As Integer = 0 To SBOapp.Menus.Count - 1

            Try
                ShowMenuItem(SBOapp.Menus.Item(i).UID)
            Catch ex As Exception
            End Try


        Next

    End Sub

    ''' <summary>
    ''' Depth-first recursion over submenus. An exception while walking this entry's children stops
    ''' only that entry, and tmpLevel is still trimmed afterwards.
    ''' </summary>
    Public Shared Sub ShowMenuItem(ByVal pUID As String)

        tmpLevel &= "  "

        Try
            If SBOapp.Menus.Item(pUID).SubMenus IsNot Nothing Then

                For i As Integer = 0 To SBOapp.Menus.Item(pUID).SubMenus.Count - 1

                    ShowMenuItem(SBOapp.Menus.Item(pUID).SubMenus.Item(i).UID)

                Next

            End If
        Catch ex As Exception
        End Try

        tmpLevel = tmpLevel.Substring(0, tmpLevel.Length - "  ".Length)

    End Sub

    ''' <summary>
    ''' Only reports: an exception from GetADOcnx is shown with its message and not rethrown.
    ''' </summary>
    Public Shared Sub CheckSQLInfo()

        Try

            'Vérifie qu'il est possible de se connecter à SQL , avec les informations stockés dans le local user ou machine
            ' cette valeur une fois renseignée est devinée directement à l'ouverture par l'appli
            GetADOcnx()

        Catch ex As Exception

            MsgBox("Attention, informations de connexions SQL ne sont pas valides : " & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.ProductName)

        End Try

    End Sub

    ''' <summary>
    ''' The storage used for the SQL login depends on SQLSaveMode: the global registry, the local
    ''' registry, the single-row SBOTSQL user table, or, for any other mode, a lookup chain.
    ''' </summary>
    Public Shared Property SQLLogin As String
        Get
            Dim sTmp As String

            Select Case SQLSaveMode

                Case enSQLSaveMode.Global_Registre
                    Return GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "", Nothing)
                Case enSQLSaveMode.Local_Registre
                    Return LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "")
                Case enSQLSaveMode.Database
                    ' Database mode reads the table without first making sure it exists.
                    Return GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")
                Case Else

                    ' Fallback order: local store, then global store, then the table when a
                    ' company is connected. The table is created first if needed, and a failure
                    ' throws with the company's last error text. "" is returned when nothing is
                    ' found and there is no connection.
                    sTmp = LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "")
                    If sTmp = "" Then sTmp = GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "User", "", Nothing)

                    If sTmp = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then

                        If Not InitIXVINOR_SBOTSQL() Then

                            Throw New Exception("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription())

                        End If

                        sTmp = GetSelect("SELECT ""U_SQLLogin"" FROM ""@IXVINOR_SBOTSQL""")

                    End If

                    Return sTmp

            End Select

        End Get
        Set(value As String)

            ' Registry modes write directly. Database and Auto write to the table when connected
            ' and otherwise fall back to the global store, where Auto's getter will find the
            ' value.
            Select Case SQLSaveMode

                Case enSQLSaveMode.Global_Registre
                    GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value, Nothing)
                Case enSQLSaveMode.Local_Registre
                    LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value)
                Case enSQLSaveMode.Database, enSQLSaveMode.Auto

                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then

                        If Not InitIXVINOR_SBOTSQL() Then

                            ' A failed table creation only warns; the INSERT or UPDATE below still
                            ' runs.
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription(), MsgBoxStyle.Exclamation)

                        End If

                        ' The first save inserts one row with Code and Name "1". Later saves
                        ' UPDATE every row, so the table keeps a single login.
                        If GetSelect("SELECT COUNT(*) FROM ""@IXVINOR_SBOTSQL""") < 1 Then

                            SQLExec("INSERT INTO ""@IXVINOR_SBOTSQL"" (""Code"", ""Name"", ""U_SQLLogin"") VALUES ('1','1','" & StrClean(value, False) & "')")

                        Else

                            SQLExec("UPDATE ""@IXVINOR_SBOTSQL"" SET ""U_SQLLogin""='" & StrClean(value, False) & "'")

                        End If

                    Else

                        ' Without a connected company, Database and Auto both keep the value in
                        ' the global store.
                        GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "User", value, Nothing)

                    End If
            End Select

        End Set
    End Property


End Class
