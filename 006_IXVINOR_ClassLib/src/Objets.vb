Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Microsoft.Win32

''' <summary>
''' Outils généraux : chaînes (SQL, XML), nombres, dates, fichiers, registre, cryptage.
''' Module : les membres sont appelés sans préfixe dans les fichiers qui importent IXVINOR_ClassLib.
''' </summary>
Public Module Objets

    ''' <summary>
    ''' Mode d'exécution d'une tâche, d'une planification ou d'un export. Les noms de même valeur
    ''' sont les différentes écritures d'un même mode.
    ''' </summary>
    Public Enum enExecMode
        Normal = 0
        Duplicate = 1
        Modifier = 2
        byCode = 3
        Manual = 4
        Manually = Manual
        emtManuel = Manual
        Service = 5
        emtService = Service
        Job = 6
        exSilent = 7
        ExecMode_Silent = exSilent
    End Enum

    ''' <summary>Niveaux de log (plus la valeur est haute, plus le message est détaillé).</summary>
    Public Enum AddLogLevels
        Errors = 1
        Warning = 2
        Debug = 5
    End Enum

    Public Enum enuLogType
        Technique = 5
    End Enum

    Private Const CryptDefaultKey As String = "IXVINOR_ClassLib"

#Region "Chaînes"
    ''' <summary>
    ''' Prépare une valeur pour un littéral SQL : les apostrophes sont doublées, ex. l'été donne l''été.
    ''' </summary>
    Public Function StrClean(ByVal pStr As String, Optional ByVal pAddQuotes As Boolean = False) As String
        Dim s As String = Replace(pStr & "", "'", "''")
        Return IIf(pAddQuotes, "'" & s & "'", s)
    End Function

    ''' <summary>Valeur en texte ; Nothing et DBNull donnent "".</summary>
    Public Function GetStr(ByVal pVal As Object, Optional ByVal pTrim As Boolean = False) As String
        If pVal Is Nothing OrElse IsDBNull(pVal) Then Return ""
        Return IIf(pTrim, CStr(pVal).Trim, CStr(pVal))
    End Function

    ''' <summary>Valeur numérique ; Nothing et DBNull donnent pDefault.</summary>
    Public Function GetVal(ByVal pVal As Object, ByVal pDefault As Object) As Object
        If pVal Is Nothing OrElse IsDBNull(pVal) Then Return pDefault
        Return xVal(pVal)
    End Function

    ''' <summary>
    ''' Val qui accepte la virgule comme séparateur décimal : "12,5" et "12.5" donnent 12.5 ;
    ''' vide, Nothing et DBNull donnent 0.
    ''' </summary>
    Public Function xVal(ByVal pVal As Object) As Double
        If pVal Is Nothing OrElse IsDBNull(pVal) Then Return 0
        Return Val(CStr(pVal).Replace(",", "."))
    End Function

    ''' <summary>
    ''' Nombre en texte pour SQL ou XML : le séparateur décimal devient un point, ex. "12,500000"
    ''' donne "12.500000".
    ''' </summary>
    Public Function ValClean(ByVal pVal As Object, Optional ByVal pAddQuotes As Boolean = False, Optional ByVal pEmptyAsNull As Boolean = False, Optional ByVal pDecimalPoint As Boolean = True) As String
        Dim s As String = GetStr(pVal, True).Replace(" ", "")
        If s = "" Then Return IIf(pEmptyAsNull, "NULL", "0")
        If pDecimalPoint Then s = s.Replace(",", ".")
        Return IIf(pAddQuotes, "'" & s & "'", s)
    End Function

    ''' <summary>Echappe les caractères spéciaux XML (&amp; &lt; &gt; " ') d'une valeur.</summary>
    Public Function StrCleanXML(ByVal pVal As Object) As String
        Return System.Security.SecurityElement.Escape(GetStr(pVal))
    End Function

    ''' <summary>
    ''' Retire d'un texte XML les caractères interdits en XML 1.0 (caractères de contrôle), qui
    ''' font échouer LoadXml / InnerXml.
    ''' </summary>
    Public Function StrCleanInnerXML(ByVal pXML As String, Optional ByVal pRemoveDeclaration As Boolean = False) As String
        Dim s As String = Regex.Replace(pXML & "", "[\x00-\x08\x0B\x0C\x0E-\x1F]", "")
        If pRemoveDeclaration Then s = Regex.Replace(s, "^\s*<\?xml[^>]*\?>", "")
        Return s
    End Function

    ''' <summary>
    ''' XML pour la DI API (ReadXml, GetBusinessObjectFromXML, UpdateFromXML) : nettoyé, avec la
    ''' déclaration UTF-16 qu'elle attend pour une chaîne.
    ''' </summary>
    Public Function StrCleanInnerXMLForDIAPI(ByVal pXML As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-16""?>" & StrCleanInnerXML(pXML, True)
    End Function

    ''' <summary>Nom utilisable comme nom de champ ou de dossier : tout sauf lettres, chiffres et _ devient _.</summary>
    Public Function CleanNomChamp(ByVal pStr As String) As String
        Return Regex.Replace(pStr & "", "[^A-Za-z0-9_]", "_")
    End Function

    ''' <summary>Nom de fichier valide : les caractères \ / : * ? " &lt; &gt; | deviennent _.</summary>
    Public Function CleanNomFichier(ByVal pStr As String) As String
        Return Regex.Replace(pStr & "", "[\\/:*?""<>|\x00-\x1F]", "_")
    End Function

    ''' <summary>
    ''' Découpe une ligne CSV : un champ entre guillemets peut contenir le séparateur, et "" y vaut
    ''' un guillemet. Ex. a;"b;c";"d""e" donne a | b;c | d"e.
    ''' </summary>
    Public Function StrSplitWithDblQuote(ByVal pLine As String, ByVal pSeparator As String) As String()
        Dim fields As New List(Of String)
        Dim field As New StringBuilder
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < pLine.Length
            Dim c As Char = pLine(i)
            If inQuotes Then
                If c = """"c AndAlso i + 1 < pLine.Length AndAlso pLine(i + 1) = """"c Then
                    field.Append(""""c) : i += 1
                ElseIf c = """"c Then
                    inQuotes = False
                Else
                    field.Append(c)
                End If
            ElseIf c = """"c Then
                inQuotes = True
            ElseIf String.CompareOrdinal(pLine, i, pSeparator, 0, pSeparator.Length) = 0 Then
                fields.Add(field.ToString) : field.Clear()
                i += pSeparator.Length - 1
            Else
                field.Append(c)
            End If
            i += 1
        End While
        fields.Add(field.ToString)
        Return fields.ToArray
    End Function

    Public Function IsStrEmailValid(ByVal pStr As String) As Boolean
        Return Regex.IsMatch(pStr & "", "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$")
    End Function

    ''' <summary>
    ''' True quand pNewVersion est plus récente que pVersion, en comparant les nombres un à un :
    ''' "2.10.0" est plus récente que "2.9.1", et toute version l'est par rapport à "0".
    ''' </summary>
    Public Function IsUpperVersion(ByVal pVersion As String, ByVal pNewVersion As String) As Boolean
        Dim v1() As String = (pVersion & "").Trim.Split("."c)
        Dim v2() As String = (pNewVersion & "").Trim.Split("."c)
        For i As Integer = 0 To Math.Max(v1.Length, v2.Length) - 1
            Dim n1 As Double = If(i < v1.Length, xVal(v1(i)), 0)
            Dim n2 As Double = If(i < v2.Length, xVal(v2(i)), 0)
            If n2 <> n1 Then Return n2 > n1
        Next
        Return False
    End Function
#End Region

#Region "Nombres et dates"
    Public Function Max(ByVal pVal1 As Double, ByVal pVal2 As Double) As Double
        Return IIf(pVal1 > pVal2, pVal1, pVal2)
    End Function

    Public Function Min(ByVal pVal1 As Double, ByVal pVal2 As Double) As Double
        Return IIf(pVal1 < pVal2, pVal1, pVal2)
    End Function

    ''' <summary>Date écrite à la française, ex. "05/03/2025 14:30:00" ; vide donne Nothing.</summary>
    Public Function Str2DateFr(ByVal pStr As String) As Date
        If (pStr & "").Trim = "" Then Return Nothing
        Return Date.Parse(pStr, New CultureInfo("fr-FR"))
    End Function

    Public Function Date2StrFr(ByVal pDate As Date) As String
        Return pDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Date pour une requête SQL, ex. 2025-03-05 14:30:00 (sans l'heure si pWithTime est False).</summary>
    Public Function Date2SQL(ByVal pDate As Date, Optional ByVal pAddQuotes As Boolean = True, Optional ByVal pWithTime As Boolean = True) As String
        Dim s As String = pDate.ToString(IIf(pWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        Return IIf(pAddQuotes, "'" & s & "'", s)
    End Function
#End Region

#Region "Fichiers"
    ''' <summary>Dossier de l'application, avec le \ final si pWithSeparator.</summary>
    Public Function AppPath(Optional ByVal pWithSeparator As Boolean = False) As String
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c) & IIf(pWithSeparator, "\", "")
    End Function

    Public Function FileRead(ByVal pFileName As String, Optional ByVal pMsgErr As Boolean = False, Optional ByVal pRaiseErr As Boolean = True, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pDetectEncoding As Boolean = True) As String
        Try
            Using sr As New StreamReader(pFileName, If(pEncoding, Encoding.Default), pDetectEncoding)
                Return sr.ReadToEnd
            End Using
        Catch ex As Exception
            If pMsgErr Then MsgBox("Erreur de lecture du fichier " & pFileName & " : " & ex.Message, MsgBoxStyle.Critical)
            If pRaiseErr Then Throw
            Return ""
        End Try
    End Function

    Public Sub FileWrite(ByVal pFileName As String, ByVal pText As String, Optional ByVal pAppend As Boolean = False, Optional ByVal pMsgErr As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing)
        Try
            Using sw As New StreamWriter(pFileName, pAppend, If(pEncoding, Encoding.Default))
                sw.Write(pText)
            End Using
        Catch ex As Exception
            If Not pMsgErr Then Throw
            MsgBox("Erreur d'écriture du fichier " & pFileName & " : " & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Ecrit une DataTable dans un fichier texte, une ligne par enregistrement, les valeurs
    ''' séparées par pSeparator (précédées des noms de colonnes si pIncludeFieldName).
    ''' </summary>
    Public Sub WriteDataTableInFile(ByVal pDataTable As DataTable, ByVal pFileName As String, Optional ByVal pSeparator As String = ";", Optional ByVal pIncludeFieldName As Boolean = False, Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pAppend As Boolean = False)
        Using sw As New StreamWriter(pFileName, pAppend, If(pEncoding, Encoding.Default))
            If pIncludeFieldName Then sw.WriteLine(String.Join(pSeparator, pDataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each dr As DataRow In pDataTable.Rows
                sw.WriteLine(String.Join(pSeparator, dr.ItemArray.Select(Function(v) GetStr(v))))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Ecrit dans pFolder la ressource incorporée pRessourceName de l'assembly de pType, sous son
    ''' nom sans l'espace de noms racine : "LorriNo.resX.txt" donne pFolder\resX.txt.
    ''' </summary>
    Public Sub ExtractRessource(ByVal pRessourceName As String, ByVal pFolder As String, ByVal pType As Type)
        Using s As Stream = pType.Assembly.GetManifestResourceStream(pRessourceName)
            If s Is Nothing Then Throw New Exception("Ressource introuvable : " & pRessourceName)
            Using f As FileStream = File.Create(Path.Combine(pFolder, pRessourceName.Substring(pRessourceName.IndexOf(".") + 1)))
                s.CopyTo(f)
            End Using
        End Using
    End Sub
#End Region

#Region "Registre"
    ''' <summary>
    ''' Paramètre commun à la machine : HKLM\SOFTWARE\pAppName\pSection (pBaseKey remplace HKLM).
    ''' </summary>
    Public Function GlobalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "", Optional ByVal pBaseKey As RegistryKey = Nothing) As Object
        Using rk As RegistryKey = If(pBaseKey, Registry.LocalMachine).OpenSubKey("SOFTWARE\" & pAppName & "\" & pSection)
            If rk Is Nothing Then Return pDefault
            Return rk.GetValue(pKey, pDefault)
        End Using
    End Function

    Public Sub GlobalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object, Optional ByVal pBaseKey As RegistryKey = Nothing)
        Using rk As RegistryKey = If(pBaseKey, Registry.LocalMachine).CreateSubKey("SOFTWARE\" & pAppName & "\" & pSection)
            rk.SetValue(pKey, pValue)
        End Using
    End Sub

    ''' <summary>Paramètre de l'utilisateur Windows : HKCU\SOFTWARE\pAppName\pSection.</summary>
    Public Function LocalGetSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "") As Object
        Return GlobalGetSetting(pAppName, pSection, pKey, pDefault, Registry.CurrentUser)
    End Function

    Public Sub LocalSaveSetting(ByVal pAppName As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        GlobalSaveSetting(pAppName, pSection, pKey, pValue, Registry.CurrentUser)
    End Sub
#End Region

#Region "Cryptage"
    ''' <summary>
    ''' Empreinte MD5 en base 64 (24 caractères) : SBOTools en fait une clé TripleDES, qui veut 16 ou
    ''' 24 octets.
    ''' </summary>
    Public Function MD5(ByVal pStr As String, Optional ByVal pUpperCase As Boolean = False) As String
        Using h As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim s As String = Convert.ToBase64String(h.ComputeHash(Encoding.UTF8.GetBytes(pStr & "")))
            Return IIf(pUpperCase, s.ToUpper, s)
        End Using
    End Function

    ''' <summary>
    ''' Crypte une chaîne en AES avec une clé tirée de pKey (SHA-256) ; le résultat (vecteur
    ''' d'initialisation puis données) est en base 64. StrDecrypt avec la même clé le relit.
    ''' </summary>
    Public Function StrCrypt(ByVal pStr As String, Optional ByVal pKey As String = CryptDefaultKey) As String
        Using oAes As Aes = Aes.Create()
            oAes.Key = CryptKey(pKey)
            Dim data() As Byte = Encoding.UTF8.GetBytes(pStr & "")
            Using enc As ICryptoTransform = oAes.CreateEncryptor()
                Return Convert.ToBase64String(oAes.IV.Concat(enc.TransformFinalBlock(data, 0, data.Length)).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Décrypte une chaîne de StrCrypt ; "" donne "". Une chaîne qui ne se décrypte pas avec pKey
    ''' donne "" (avec un message si pMsgErr).
    ''' </summary>
    Public Function StrDecrypt(ByVal pStr As String, Optional ByVal pKey As String = CryptDefaultKey, Optional ByVal pMsgErr As Boolean = True) As String
        If pStr & "" = "" Then Return ""
        Try
            Dim data() As Byte = Convert.FromBase64String(pStr)
            Using oAes As Aes = Aes.Create()
                oAes.Key = CryptKey(pKey)
                oAes.IV = data.Take(16).ToArray
                Using dec As ICryptoTransform = oAes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            If pMsgErr Then MsgBox("Impossible de décrypter la valeur : " & ex.Message, MsgBoxStyle.Exclamation)
            Return ""
        End Try
    End Function

    Private Function CryptKey(ByVal pKey As String) As Byte()
        Using h As SHA256 = SHA256.Create()
            Return h.ComputeHash(Encoding.UTF8.GetBytes(pKey & ""))
        End Using
    End Function
#End Region

#Region "Système"
    ''' <summary>Ecrit dans le journal des événements Windows (Application) sous le nom du produit.</summary>
    Public Sub AddEventLog(ByVal pMessage As String, Optional ByVal pType As EventLogEntryType = EventLogEntryType.Information)
        EventLog.WriteEntry(Application.ProductName, pMessage, pType)
    End Sub

    ''' <summary>Poste, utilisateur, système, framework et culture, sur une ligne, pour les logs.</summary>
    Public Function GetSystemInfos() As String
        Return "Machine : " & Environment.MachineName & " - Utilisateur : " & Environment.UserDomainName & "\" & Environment.UserName &
               " - OS : " & Environment.OSVersion.VersionString & IIf(Environment.Is64BitOperatingSystem, " 64 bits", " 32 bits") &
               " - Processus : " & IIf(Environment.Is64BitProcess, "64 bits", "32 bits") & " - CLR : " & Environment.Version.ToString &
               " - Culture : " & CultureInfo.CurrentCulture.Name
    End Function

    ''' <summary>
    ''' Remplace le contenu de pDest par celui de pSrc, avec les mêmes clés (Collection ne donne pas
    ''' ses clés : elles sont lues dans sa table interne).
    ''' </summary>
    Public Sub CopyCol(ByVal pSrc As Collection, ByVal pDest As Collection)
        Dim keyed As IDictionary = GetType(Collection).GetField("m_KeyedNodesHash", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(pSrc)
        Dim nodeValue As FieldInfo = GetType(Collection).GetNestedType("Node", BindingFlags.NonPublic).GetField("m_Value", BindingFlags.NonPublic Or BindingFlags.Instance)
        pDest.Clear()
        For i As Integer = 1 To pSrc.Count
            Dim item As Object = pSrc(i)
            Dim key As String = keyed.Keys.Cast(Of String).FirstOrDefault(Function(k) nodeValue.GetValue(keyed(k)) Is item)
            If key Is Nothing Then pDest.Add(item) Else pDest.Add(item, key)
        Next
    End Sub

    ''' <summary>Demande une valeur à l'utilisateur ; Annuler donne "". pPassword masque la saisie.</summary>
    Public Function InputBox(ByVal pPrompt As String, Optional ByVal pTitle As String = "", Optional ByVal pDefault As String = "", Optional ByVal pPassword As Boolean = False) As String
        Using frm As New Form With {.Text = pTitle, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen,
                                    .ClientSize = New Size(380, 110), .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
            Dim lbl As New Label With {.Text = pPrompt, .Location = New Point(10, 10), .Size = New Size(360, 30)}
            Dim txt As New TextBox With {.Text = pDefault, .Location = New Point(10, 45), .Width = 360, .UseSystemPasswordChar = pPassword}
            Dim bOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(214, 77)}
            Dim bAnnuler As New Button With {.Text = "Annuler", .DialogResult = DialogResult.Cancel, .Location = New Point(295, 77)}
            frm.Controls.AddRange(New Control() {lbl, txt, bOK, bAnnuler})
            frm.AcceptButton = bOK : frm.CancelButton = bAnnuler
            Return IIf(frm.ShowDialog() = DialogResult.OK, txt.Text, "")
        End Using
    End Function
#End Region

End Module
