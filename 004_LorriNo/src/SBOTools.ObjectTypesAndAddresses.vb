' Maps object-type names read from an embedded text resource to object types and document keys. It
' also lays out business-partner addresses using each country's address template, and routes UI
' item events to the license form, the selection and search lists, and the registered forms.
' GetObjectTypeFromStrings and GetObjectKeyFromStrings each parse the same semicolon-separated
' resource once into their own static table. In that resource, column 0 is the object type, column
' 1 its name, column 2 a table suffix and column 3 a document flag. GetAddressDescription reads
' one CRD1 row into a clsAddressFormater, whose ToString resolves the country and state and then
' expands the country's template. The UI part adds helpers that bring the client window to the
' front and load event filters from a text file.
Imports SAPbobsCOM
Imports System.Diagnostics
Imports System.Globalization
Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports IXVINOR_ClassLib.Objets
Imports LorriNo.SBOTools.UI
Imports SAPbouiCOM

Partial Public Class SBOTools

  Public Shared Function GetObjectTypeFromStrings(ByVal pStrObjectString As String) As String
    ' Built on the first call and kept for the life of the process. Keys are upper-cased names, so
    ' the lookup ignores case.
    Static sTabExcelToTypes As Hashtable = Nothing

    If sTabExcelToTypes Is Nothing Then
      sTabExcelToTypes = New Hashtable
      '-- Initialisation du tableau de conversion
      Dim SR As StreamReader = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
      Dim S As String = SR.ReadLine()
      ' The first line of the resource is skipped as a header. Reading stops at the first empty
      ' line or at end of stream, because a Nothing line also compares equal to an empty string in
      ' VB.
      S = SR.ReadLine()
      While S <> ""
        Dim AR() As String = S.Split(";")
        ' Maps upper-cased column 1 to column 0. A repeated name makes Hashtable.Add throw, and
        ' that exception is raised outside the Try below.
        sTabExcelToTypes.Add(AR(1).ToUpper, AR(0))
        S = SR.ReadLine()
      End While
      SR.Close()
    End If

    Try
      If sTabExcelToTypes.ContainsKey(pStrObjectString.ToUpper) Then
        Return CType(sTabExcelToTypes(pStrObjectString.ToUpper()), String)
      Else
        ' Unknown names are returned unchanged, so a caller may pass an object type directly.
        Return pStrObjectString
      End If
    Catch ex As Exception
      ' Reached, for example, when pStrObjectString is Nothing, because ToUpper then throws.
      Throw New Exception("GetObjectTypeFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
    End Try

  End Function

  Public Shared Function GetObjectKeyFromStrings(ByVal pStrObjectString As String, ByVal pStrObjectKey As String) As String
    ' A separate table over the same resource, keyed by the object type exactly as written in
    ' column 0 (case-sensitive, unlike the name table). Each value is column 2 and column 3 joined
    ' by a pipe.
    Static sTabExcelToKeys As Hashtable = Nothing

    If sTabExcelToKeys Is Nothing Then
      sTabExcelToKeys = New Hashtable
      '-- Initialisation Du tableau de conversion =) 
      Dim SR As StreamReader = New StreamReader(GetEmbeddedFile("resObjectTypesNames.txt"))
      Dim S As String = SR.ReadLine()
      S = SR.ReadLine()
      While S <> ""
        Dim AR() As String = S.Split(";")
        sTabExcelToKeys.Add(AR(0), AR(2) & "|" & AR(3))
        S = SR.ReadLine()
      End While
      SR.Close()
    End If

    Try
      ' Part 1 of the pipe-joined value is the document flag. An object type missing from the
      ' table yields Nothing, whose ToString throws and lands in the handler below.
      Select Case sTabExcelToKeys(pStrObjectString).ToString.Split("|")(1)
        Case "1" ' Document => A partir d'un DocNum on recherche le DocEntry
          ' For documents the key is treated as a DocNum and translated to the DocEntry of table
          ' "O" plus column 2. Val keeps only the leading number, so "123abc" gives 123 and a
          ' non-numeric key gives 0. The invariant culture keeps a dot as the decimal separator
          ' whatever the thread culture.
          Return GetSelect("SELECT ""DocEntry"" FROM ""O" & sTabExcelToKeys(pStrObjectString).ToString.Split("|")(0) & """ WHERE ""DocNum"" = " & Val(pStrObjectKey).ToString(CultureInfo.InvariantCulture))
        Case "0" ' Autre
          Return pStrObjectKey
        Case Else
          Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'a pas de statut de document (0 ou 1) dans le fichier.")
      End Select
    Catch ex As Exception
      Throw New Exception("GetObjectKeyFromStrings : L'objType " & pStrObjectString & " n'est pas définit dans le fichier")
    End Try

  End Function

  ''' <summary>
  ''' Returns an empty string when the partner has no address of that name and type. Otherwise the
  ''' address is laid out with its country's template, and this can throw when the country is not
  ''' found.
  ''' </summary>
  Public Shared Function GetAddressDescription(ByVal pCardCode As String, ByVal pAddressName As String, ByVal pAddressType As BoAddressType) As String
    Using lBOM As New DI.BusinessObjectManager(Nothing)
      Dim RS As Recordset = lBOM.GetBusinessObject(BoObjectTypes.BoRecordset)
      ' Ship-to addresses are searched with type S; every other BoAddressType value is searched as
      ' B.
      Dim lStrSql As String = "SELECT * FROM ""CRD1"" WHERE ""CardCode"" = '" & StrClean(pCardCode, False) & "' AND ""Address"" = '" & StrClean(pAddressName, False) & "' AND ""AdresType"" = '" & IIf(pAddressType = BoAddressType.bo_ShipTo, "S", "B") & "'"
      RS.DoQuery(lStrSql)
      If RS.EoF Then Return ""
      Dim ocFmtr As New SBOTools.clsAddressFormater
      ' The address name fills the {TITLE} field of the template. Only codes are read for state
      ' and country; ToString looks up their names.
      ocFmtr.Titre = pAddressName
      ocFmtr.NRue = GetStr(RS.Fields.Item("StreetNo").Value, False)
      ocFmtr.Rue = GetStr(RS.Fields.Item("Street").Value, False)
      ocFmtr.Batiments = GetStr(RS.Fields.Item("Block").Value, False)
      ocFmtr.Ville = GetStr(RS.Fields.Item("City").Value, False)
      ocFmtr.CP = GetStr(RS.Fields.Item("ZipCode").Value, False)
      ocFmtr.District = GetStr(RS.Fields.Item("County").Value, False)
      ocFmtr.CodeEtatFederal = GetStr(RS.Fields.Item("State").Value, False)
      ocFmtr.CodePays = GetStr(RS.Fields.Item("Country").Value, False)
      ocFmtr.NRue = GetStr(RS.Fields.Item("StreetNo").Value, False)
      ocFmtr.BatimentsEtagePorte = GetStr(RS.Fields.Item("Building").Value, False)
      ocFmtr.CodeLieuFonction = GetStr(RS.Fields.Item("GlblLocNum").Value, False)
      Return ocFmtr.ToString
    End Using
  End Function

  ''' <summary>
  ''' Every event goes through the handlers in a fixed order: license form, then selection and
  ''' search lists, then the registered form object. Each handler receives the same ByRef
  ''' BubbleEvent, so a later one can change what an earlier one set.
  ''' </summary>
  Private Shared Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.ItemEvent
    Try
      ' The license form, the selection lists, the grid searches and the forms registered in UI.Forms are handled.
      ' Errors are shown to the user and not passed back to the caller.
      If pVal.FormTypeEx = "IXVINOR_Licence" Then
        LicenseLib.FrmLicense_ItemEvent(FormUID, pVal, BubbleEvent)
      End If
      frmSelect.ItemEvents(FormUID, pVal, BubbleEvent)
      frmSearch.ItemEvents(FormUID, pVal, BubbleEvent)
      If UI.Forms.htForms.ContainsKey(FormUID) Then
        With DirectCast(UI.Forms.htForms(FormUID), clsSBOForms)
          ' With the CFL auto-managed, a click on an item's picker is kept and passed to PickerEvent.
          If .CFLAutoManaged AndAlso pVal.BeforeAction AndAlso pVal.EventType = SAPbouiCOM.BoEventTypes.et_PICKER_CLICKED Then
            ' The picker position is stored on the form object before PickerEvent and ItemEvent
            ' are called.
            .PickerClicked = True : .PickerClicked_ItemUID = pVal.ItemUID : .PickerClicked_ColUID = pVal.ColUID : .PickerClicked_Row = pVal.Row
            .PickerEvent(pVal.ItemUID, pVal.ColUID, pVal.Row)
          End If
          .ItemEvent(pVal, BubbleEvent)
        End With
      End If
    Catch ex As Exception
      MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Critical, "Exception SBOTOOLS")
    End Try
  End Sub


  ''' <summary>
  ''' Holds the inputs of one form load. AppName and XML must be set before Load; Load fills FormUID
  ''' and Form.
  ''' </summary>
  Private Class FormLoader
    Friend AppName As String
    Friend XML As XmlDocument
    Friend FormUID As String
    Friend Form As SAPbouiCOM.Form
    Friend ForceKeyName As String = ""

    Friend Sub Load()
      ' The UID comes from the batch XML itself. Without a form uid attribute, SelectSingleNode
      ' returns Nothing and reading Value throws.
      FormUID = XML.SelectSingleNode("/Application/forms/action/form/@uid").Value
      ' The form is made visible only at the end, after FormLoadSettings has run.
      FormXMLSetVisible(XML, False)
      SBOapp.LoadBatchActions(StrCleanInnerXML(XML.InnerXml, False))
      ' Chargement des paramètres settings
      FormLoadSettings(AppName, FormUID, True, False, ForceKeyName)
      ' Affichage de la form
      Form = SBOforms.Item(FormUID)
      Form.Visible = True
    End Sub
  End Class

  ''' <summary>
  ''' Public fields hold the address parts, and ToString(format) expands a template in which each $
  ''' introduces a field code. The private fields are the parser's cursor state, reset on each call,
  ''' so one instance must not format two templates at the same time.
  ''' </summary>
  Public Class clsAddressFormater
    Public Rue As String = ""
    Public Ville As String = ""
    Public CP As String = ""
    Public District As String = ""
    Public CodeEtatFederal As String = ""
    Public EtatFederal As String = ""
    Public CodePays As String = ""
    Public Pays As String = ""
    Public Batiments As String = ""
    Public BatimentsEtagePorte As String = ""
    Public TypeAdresse As String = ""
    Public NRue As String = ""
    Public IdAdresse2 As String = ""
    Public IdAdresse3 As String = ""
    Public Prenom As String = ""
    Public DeuxiemePrenom As String = ""
    Public Nom As String = ""
    Public Titre As String = ""
    Public Poste As String = ""
    Public CodeLieuFonction As String = ""

    Private StringFormat As String = ""
    Private ResultString As String = ""
    Private iC As Integer = 0
    Private nC As Integer = 0
    ''' <summary>
    ''' A value of -1 means no length limit. An L field sets it, and the next field consumes it and
    ''' resets it.
    ''' </summary>
    Private LengthNextField As Integer = -1

    ''' <summary>
    ''' Style letters are applied in the order P, U, O, so a style with both U and O ends in lower
    ''' case. P is skipped on empty text so that Substring does not fail.
    ''' </summary>
    Private Function DoStyle(pStr As String, pStyle As String) As String
      DoStyle = pStr
      If pStyle.Contains("P") AndAlso DoStyle <> "" Then DoStyle = DoStyle.Substring(0, 1).ToUpper & DoStyle.Substring(1)
      If pStyle.Contains("U") Then DoStyle = DoStyle.ToUpper
      If pStyle.Contains("O") Then DoStyle = DoStyle.ToLower
    End Function

    Private Function GetFieldValueByCode(pFieldCode As String, Optional pStyle As String = "") As String
      Dim Result As String = ""
      Select Case pFieldCode
        Case "1" : Result = Rue
        Case "2" : Result = Ville
        Case "3" : Result = CP
        Case "4" : Result = District
        ' A D style, or an empty state code, selects the full state name instead of the code.
        ' Field 6 does the same for the country.
        Case "5" : If pStyle.Contains("D") OrElse CodeEtatFederal = "" Then Result = EtatFederal Else Result = CodeEtatFederal
        Case "6" : If pStyle.Contains("D") OrElse CodePays = "" Then Result = Pays Else Result = CodePays
        Case "7" : Result = Batiments
        Case "B" : Result = BatimentsEtagePorte
        Case "A" : Result = TypeAdresse
        Case "T" : Result = NRue
        Case "N" : Result = vbNewLine
        Case "8" : Result = IdAdresse2
        Case "9" : Result = IdAdresse3
        Case "{FN}" : Result = Prenom
        Case "{MN}" : Result = DeuxiemePrenom
        Case "{LN}" : Result = Nom
        Case "{TITLE}" : Result = Titre
        Case "{POSITION}" : Result = Poste
        Case "{GLN}" : Result = CodeLieuFonction
        ' The style of an L field is the length. For example, $L[5]$1 keeps the first 5 characters
        ' of Rue; the L field itself writes nothing.
        Case "L" : LengthNextField = CInt(xVal(pStyle)) : Return ""
        ' Unknown codes are written literally. An empty code, such as a $ at the end of the
        ' template, writes nothing.
        Case Else : Result = pFieldCode
      End Select
      If LengthNextField > -1 Then
        Result = Left(Result, LengthNextField)
        LengthNextField = -1
      End If
      Return DoStyle(Result, pStyle)
    End Function

    Private Sub ReadToNextField()
      ' Copies literal template text up to the next $ or the end of the template.
      While iC < StringFormat.Length AndAlso StringFormat(iC) <> "$"
        ResultString &= StringFormat(iC)
        iC += 1
      End While
    End Sub

    Private Sub ReadField()
      Dim tmp As String = ""
      ' Skips the $ and takes one character as the code. A { starts a braced code such as {FN},
      ' read up to the closing brace.
      iC += 1
      If iC < nC Then tmp = StringFormat(iC)
      iC += 1
      If tmp = "{" Then
        Do While iC < nC AndAlso StringFormat(iC) <> "}"
          tmp &= StringFormat(iC)
          iC += 1
        Loop
        tmp &= "}"
        iC += 1
      End If
      Dim sStyle As String = ""
      ' An optional [..] directly after the code holds its style letters.
      If iC < nC AndAlso StringFormat(iC) = "[" Then
        iC += 1
        Do While iC < nC AndAlso StringFormat(iC) <> "]"
          sStyle &= StringFormat(iC)
          iC += 1
        Loop
        iC += 1
      End If
      ResultString &= GetFieldValueByCode(tmp, sStyle)
    End Sub

    Public Overloads Function ToString(pStringFormat As String) As String
      StringFormat = pStringFormat
      ResultString = ""
      iC = 0
      nC = StringFormat.Length
      LengthNextField = -1
      ' Example: "$1, $3 $2[U]" with Rue "rue X", CP "75000" and Ville "Paris" expands to field 1,
      ' literal ", ", field 3, literal " ", and field 2 upper-cased, giving "rue X, 75000 PARIS".
      ' After trailing literal text, ReadField still runs once but appends nothing.
      Do While iC < nC
        ReadToNextField()
        ReadField()
      Loop
      Return ResultString
    End Function

    Public Overrides Function ToString() As String
      ' The country is looked up by code, then by name, then with each field tried against the
      ' other column. So CodePays and Pays may each hold either a code or a name.
      Dim RS As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
      RS.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Code""='" & StrClean(CodePays, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Name""='" & StrClean(Pays, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Code""='" & StrClean(Pays, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"", ""AddrFormat"" FROM OCRY WHERE ""Name""='" & StrClean(CodePays, False) & "'")
      If RS.EoF Then
        Marshal.ReleaseComObject(RS) : RS = Nothing
        Throw New Exception("Country not found.")
      End If
      ' The AddrFormat value of the country row selects the template in OADF.
      Dim sStringFormat As String = GetSelect("SELECT ""Format"" FROM OADF WHERE ""Code""=" & RS.Fields.Item("AddrFormat").Value.ToString)
      ' Country fields, and state fields when the state is found, are overwritten with their
      ' stored code and name. Calling ToString therefore changes this object's public fields.
      CodePays = RS.Fields.Item("Code").Value
      Pays = RS.Fields.Item("Name").Value
      RS.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Code""='" & StrClean(CodeEtatFederal, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Name""='" & StrClean(EtatFederal, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Code""='" & StrClean(EtatFederal, False) & "'")
      If RS.EoF Then RS.DoQuery("SELECT ""Code"", ""Name"" FROM OCST WHERE ""Name""='" & StrClean(CodeEtatFederal, False) & "'")
      ' A state that is not found is not an error; the state fields keep their values.
      If Not RS.EoF Then
        CodeEtatFederal = RS.Fields.Item("Code").Value
        EtatFederal = RS.Fields.Item("Name").Value
      End If
      Marshal.ReleaseComObject(RS) : RS = Nothing
      Return ToString(sStringFormat)
    End Function

  End Class


  Partial Public Class UI

    ''' <summary>
    ''' Takes the SBOTools application reference once, when UI's shared fields are initialised; a
    ''' later change to SBOTools.SBOapp is not seen here.
    ''' </summary>
    Public Shared WithEvents SBOApp As SAPbouiCOM.Application = SBOTools.SBOapp

    Public Shared Sub SetFocusToB1()
      Dim oldTitle As String
      oldTitle = SBOApp.Desktop.Title
      ' A title made unique with the user name and the current time identifies this client's
      ' window among all SAP Business One processes. It is set before GetProcessesByName so that
      ' the process snapshot reports it.
      SBOApp.Desktop.Title = "SBO under " & SBOApp.Company.UserName & " - " & Now.ToString
      Dim RefreshTitleArray As Process() = Process.GetProcessesByName("SAP Business One")
      For cnt As Integer = 0 To RefreshTitleArray.Length - 1
        If RefreshTitleArray(cnt).MainWindowTitle = SBOApp.Desktop.Title Then
          ' The original title is restored before activation, and also when no window matches.
          SBOApp.Desktop.Title = oldTitle
          AppActivate(RefreshTitleArray(cnt).Id)

          Exit Sub
        End If
      Next
      SBOApp.Desktop.Title = oldTitle
    End Sub

    ''' <summary>
    ''' Lines starting with "Events" open a new filter, and other lines add an item to the current
    ''' filter; lines before the first "Events" line are ignored. The built filters replace the
    ''' application's filters only if the whole file is read without error.
    ''' </summary>
    Public Shared Sub LoadFilters(ByVal pFileName As String, Optional ByRef pSboApp As SAPbouiCOM.Application = Nothing)
      Dim lSboApp As SAPbouiCOM.Application
      Dim Filter As SAPbouiCOM.EventFilter = Nothing
      Dim FilterS As SAPbouiCOM.EventFilters
      'On lit le fichier texte et on met à jour les filtres
      If Not (pSboApp Is Nothing) Then lSboApp = pSboApp Else lSboApp = SBOApp
      FilterS = New SAPbouiCOM.EventFilters
      Dim Reader As New System.IO.StreamReader(pFileName)
      Dim Line As String
      Dim TempString As String
      Try
        While Not Reader.EndOfStream
          Line = Reader.ReadLine
          If Line.StartsWith("Events") Then
            TempString = Line.Substring(Line.IndexOf(" ") + 1)
            ' The event type number is the third space-separated token. "Events abc 7" gives "abc
            ' 7", then " 7", which CInt reads as 7.
            Filter = FilterS.Add(CType(CInt(TempString.Substring(TempString.IndexOf(" "))), SAPbouiCOM.BoEventTypes))
          ElseIf Not (Filter Is Nothing) Then
            ' The text after the first > is added. Without a >, IndexOf returns -1, so the whole
            ' line is added.
            Filter.AddEx(Line.Substring(Line.IndexOf(">") + 1))
          End If
        End While
        lSboApp.SetFilter(FilterS)
      Finally
        Reader.Close()
      End Try
    End Sub

  End Class

End Class
