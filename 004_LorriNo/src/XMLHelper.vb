' Holds a DI API business document as an XML tree in import/export layout (BOM/BO with Documents,
' Document_Lines and the other sections), edits it as strings, and saves it through SBOcomp.
' clsDocument owns the XmlDocument and the header row. Each row section is a clsObjectWithRows
' subclass that keeps a reference to its own node in that same tree and a cursor on one row.
' Values written through SetProp are tagged with a marker attribute, which is stripped before the
' XML reaches the DI API. After a successful Update, VerifUpdate reloads the saved document and
' writes back addresses, quantities, prices and weights that it did not keep. A caller constructs
' or loads the document, sets values, then calls Add or Update.
Imports IXVINOR_ClassLib.Objets
Imports SAPbobsCOM

''' <summary>
''' Outer container for the document wrapper and its section classes; it declares no state of its
''' own.
''' </summary>
Public Class XMLHelper
    ''' <summary>
    ''' Owns the XmlDocument that every section object edits, and runs PreCheck, Add, Update and the
    ''' post-save correction. Section objects capture node references at construction, so any reload
    ''' of XMLDoc must be followed by InitObjetsFromXML to rebuild them.
    ''' </summary>
    Public Class clsDocument
        Implements IDisposable
        ''' <summary>
        ''' Normal_En1_Passe sends the XML once. En2_Passe_CorrectionBugSAP_NULL_VIDE first sends a
        ''' copy with empty leaf nodes removed (see Clean), then sends the full XML again, empty
        ''' nodes included, as an update of the saved document.
        ''' </summary>
        Public Enum enXmlSaveMode
            Normal_En1_Passe
            En2_Passe_CorrectionBugSAP_NULL_VIDE
        End Enum
        Public Property SaveMode As enXmlSaveMode = enXmlSaveMode.Normal_En1_Passe
        ''' <summary>
        ''' Protected Friend so the section classes in this assembly can select their section nodes
        ''' and create elements in the same document.
        ''' </summary>
        Protected Friend XMLDoc As Xml.XmlDocument = New Xml.XmlDocument
        Public DocType As BoObjectTypes
        ''' <summary>
        ''' Points at /BOM/BO/Documents/row, the header row. It is reset by InitObjetsFromXML on
        ''' every load, and header Get/SetProp index it by child element name.
        ''' </summary>
        Public _DocNodes As Xml.XmlNode = Nothing
        Public UserFields As clsEnteteUserFields
        Public Lines As clsDocumentLines
        Public Expenses As clsAdditionalExpenses
        Public TaxExtension As clsTaxExtension
        Public AddressExtension As clsAddressExtension
        ''' <summary>
        ''' One section object shared by every line; clsLineBatchNumbers writes into it, tagging
        ''' each batch row with its line index.
        ''' </summary>
        Friend Lines_BatchNumbers As clsGlobalBatchNumbers
        ''' <summary>
        ''' Set only by GetByKey and used only by Cancel; Dispose releases the COM reference.
        ''' </summary>
        Private oDoc As Documents = Nothing
        ''' <summary>
        ''' Interface type read by reflection in SetProp and GetProp to learn whether a header
        ''' property is an enum or a DateTime.
        ''' </summary>
        Private IDoc As System.Type = GetType(IDocuments)
        ''' <summary>
        ''' Stays -1 until GetByKey succeeds; VerifUpdate falls back on it when the XML has no
        ''' DocEntry node.
        ''' </summary>
        Private _DocEntry As Integer = -1

        ''' <summary>
        ''' Comma-separated pairs "tax name=address name". The constructor splits them into the two
        ''' hashtables below, which the tax and address extensions use to mirror each other's
        ''' fields.
        ''' </summary>
        Private Const _strCorrespTaxAdr As String = "StreetS=ShipToStreet, BlockS=ShipToBlock, BuildingS=ShipToBuilding, CityS=ShipToCity, ZipCodeS=ShipToZipCode, StateS=ShipToState, CountryS=ShipToCountry, " & _
                                                    "StreetB=BillToStreet, BlockB=BillToBlock, BuildingB=BillToBuilding, CityB=BillToCity, ZipCodeB=BillToZipCode, StateB=BillToState, CountryB=BillToCountry"
        ''' <summary>
        ''' Tax-extension name to address-extension name, for example "StreetS" to "ShipToStreet";
        ''' clsTaxExtension keeps a reference to it.
        ''' </summary>
        Public htCorrespTaxAdr As New Hashtable
        ''' <summary>
        ''' Reverse of htCorrespTaxAdr, for example "ShipToStreet" to "StreetS"; clsAddressExtension
        ''' keeps a reference to it.
        ''' </summary>
        Public htCorrespAdrTax As New Hashtable

        ''' <summary>
        ''' Builds an empty document of the given object type. The skeleton XML carries the numeric
        ''' object code in AdmInfo/Object and one empty header row, and loading it also builds every
        ''' section object.
        ''' </summary>
        Public Sub New(pDocType As BoObjectTypes)
            DocType = pDocType

            ' LoadFromXMLString runs InitObjetsFromXML, so the section objects exist as soon as
            ' the constructor returns.
            LoadFromXMLString("<BOM><BO><AdmInfo><Object>" & CInt(pDocType).ToString & "</Object><Version>2</Version></AdmInfo><Documents><row></row></Documents><Document_Lines></Document_Lines></BO></BOM>")

            ' Splitting on "," leaves a leading space on every pair after the first, for example "
            ' BlockS=ShipToBlock"; both halves are therefore trimmed before use as keys.
            For Each str As String In _strCorrespTaxAdr.Split(",")
                Dim strs() = str.Split("=")
                ' The ContainsKey checks skip a repeated key instead of letting Hashtable.Add
                ' throw.
                If Not htCorrespTaxAdr.ContainsKey(strs(0).Trim) Then
                    htCorrespTaxAdr.Add(strs(0).Trim, strs(1).Trim)
                End If
                If Not htCorrespAdrTax.ContainsKey(strs(1).Trim) Then
                    htCorrespAdrTax.Add(strs(1).Trim, strs(0).Trim)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Must run after every load of XMLDoc: it re-points _DocNodes and rebuilds the section
        ''' objects, which would otherwise still refer to nodes of the previous tree.
        ''' </summary>
        Public Sub InitObjetsFromXML()
            _DocNodes = XMLDoc.SelectSingleNode("/BOM/BO/Documents/row")
            InitSousObjets()
        End Sub

        ''' <summary>
        ''' Each section node is appended before its wrapper is built, because clsObjectWithRows
        ''' selects its node once in its constructor and would otherwise keep Nothing. The
        ''' clsDocumentLines constructor reads Lines_BatchNumbers before it is rebuilt at the end of
        ''' this method, so the last step re-points it at the new batch section.
        ''' </summary>
        Private Sub InitSousObjets()
            UserFields = New clsEnteteUserFields(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/DocumentsAdditionalExpenses") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(Xml.XmlNodeType.Element, "DocumentsAdditionalExpenses", ""))
            End If
            Expenses = New clsAdditionalExpenses(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/Document_LinesAdditionalExpenses") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(Xml.XmlNodeType.Element, "Document_LinesAdditionalExpenses", ""))
            End If
            Lines = New clsDocumentLines(Me)
            ' The TaxExtension and AddressExtension nodes are both needed before the next step,
            ' because the clsTaxExtension constructor also builds the document's AddressExtension.
            If XMLDoc.SelectSingleNode("/BOM/BO/TaxExtension") Is Nothing Then XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(Xml.XmlNodeType.Element, "TaxExtension", ""))
            If XMLDoc.SelectSingleNode("/BOM/BO/AddressExtension") Is Nothing Then XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(Xml.XmlNodeType.Element, "AddressExtension", ""))
            ' Besides TaxExtension, this assigns AddressExtension, through the clsTaxExtension
            ' constructor.
            TaxExtension = New clsTaxExtension(Me)
            If XMLDoc.SelectSingleNode("/BOM/BO/BatchNumbers") Is Nothing Then
                XMLDoc.SelectSingleNode("/BOM/BO").AppendChild(XMLDoc.CreateNode(Xml.XmlNodeType.Element, "BatchNumbers", ""))
            End If
            Lines_BatchNumbers = New clsGlobalBatchNumbers(Me)
            Lines.GlobalBatchNumbers = Lines_BatchNumbers
        End Sub

        ''' <summary>
        ''' Releases only the COM document fetched by GetByKey. XMLDoc and the section objects stay
        ''' usable, so the object can still be edited and saved after disposal.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If oDoc IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oDoc)
                oDoc = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Writes one header value, first converting it to the form the import XML expects. User
        ''' fields (U_) whose column type code is 3 are turned into Date2Str text. Enum properties
        ''' go from a database valid value to the enum member name. DateTime properties are
        ''' reformatted with Date2Str. Blank input skips every conversion and is stored as given.
        ''' The node is then created or overwritten, and marked relevant so that CorrigeDoc and
        ''' PropValueIsRelevant know the caller set it.
        ''' </summary>
        Public Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            ' Indexing a node by name returns its first child element of that name, or Nothing
            ' when the property is not in the XML yet.
            Dim ExNode As Xml.XmlNode = _DocNodes(pProperty)
            ' Static locals in an instance method keep their value per instance between calls, so
            ' the recordset, the bridge object and the type cache are each built once per document
            ' object.
            Static rs As Recordset = Nothing
            Static SBOob As SBObob = SBOcomp.GetBusinessObject(BoObjectTypes.BoBridge)
            Static htUFTypes As Hashtable = Nothing

            Dim newVal As String = pVal
            ' Whitespace-only values skip every conversion below and are stored unchanged.
            If newVal.Trim <> "" Then
                ' Si UserField : recherche du type de celui-ci et reformattage de la date
                If pReformatDate AndAlso pProperty.StartsWith("U_") Then
                    If htUFTypes Is Nothing Then htUFTypes = New Hashtable
                    If Not htUFTypes.ContainsKey(pProperty) Then
                        ' The query returns no rows but exposes the column metadata; it is opened
                        ' once and reused for every later user-field lookup.
                        If rs Is Nothing Then
                            rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                            rs.DoQuery("SELECT * FROM OQUT WHERE 1=2")
                        End If
                        ' User-field types are always read from the OQUT columns, whatever DocType
                        ' is, and cached by field name so each name is queried once.
                        htUFTypes.Add(pProperty, rs.Fields.Item(pProperty).Type)
                    End If
                    ' A zero-date value (#12/30/1899#) or Date.MinValue becomes an empty string,
                    ' so the field is sent empty instead of as that date.
                    If pReformatDate AndAlso CInt(htUFTypes(pProperty)) = 3 Then
                        If CDate(newVal) = #12/30/1899# OrElse CDate(newVal) = Date.MinValue Then
                            newVal = ""
                        Else
                            newVal = Date2Str(CDate(newVal))
                        End If
                    End If
                ElseIf pTranslateEnum AndAlso IDoc.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                    ' The interop enum type is resolved by name, case-insensitively, without
                    ' throwing when it cannot be found.
                    Dim type As System.Type = System.Type.GetType("SAPbobsCOM." & IDoc.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                    Try
                        ' The bridge maps a database value to its enum integer, and GetName turns
                        ' that integer into the member name the XML expects.
                        newVal = [Enum].GetName(type, SBOob.ConvertValidValueToEnumValue(IDoc.GetProperty(pProperty).PropertyType.Name, newVal))
                    Catch ex As Exception
                        AddLog("XMLHelper.clsDocument.SetProp(" & pProperty & "," & pVal & ") : ConvertValidValueToEnumValue a échoué, on considère que c'est une EnumValue qui a été transmise ; pour de meilleurs performance, systématiquement envoyer la valeur présente en base et non la valeur de la EnumValue. (" & ex.Message & ")", AddLogLevels.Errors)
                        ' Fallback when the input was already an enum integer rather than a
                        ' database value; a non-numeric input makes CInt throw out of SetProp.
                        newVal = [Enum].GetName(type, CInt(newVal))
                    End Try
                ElseIf pReformatDate AndAlso IDoc.GetProperty(pProperty).PropertyType.Name = "DateTime" Then
                    Dim newDateVal As String = newVal
                    ' Input that IsDate rejects is retried wrapped in "#", the VB date-literal
                    ' form; if both forms fail, the value is emptied below rather than left
                    ' unparsed.
                    If Not IsDate(newDateVal) Then newDateVal = "#" & newDateVal & "#"
                    If IsDate(newDateVal) Then
                        If CDate(newDateVal) = #12/30/1899# OrElse CDate(newDateVal) = Date.MinValue Then
                            newVal = ""
                        Else
                            newVal = Date2Str(CDate(newDateVal))
                        End If
                    Else
                        newVal = ""
                    End If
                End If
            End If
            ' /Si UserField

            If ExNode Is Nothing Then
                ExNode = XMLDoc.CreateNode(Xml.XmlNodeType.Element, pProperty, "")
                ExNode.InnerText = newVal
                _DocNodes.AppendChild(ExNode)
            Else
                ExNode.InnerText = newVal
            End If
            ' Removing every attribute first clears anything carried over from a loaded export
            ' before the single relevance marker is added.
            ExNode.Attributes.RemoveAll()
            ExNode.Attributes.Append(XMLDoc.CreateAttribute(RelevantAttributeName))
            ExNode.Attributes(RelevantAttributeName).Value = "TRUE"
        End Sub

        ''' <summary>
        ''' Marker attribute meaning the caller set this value. Nodes loaded by GetByKey or
        ''' LoadFromXML lack it. ToString, Add and Update remove its text before the XML is used.
        ''' </summary>
        Protected Friend Const RelevantAttributeName As String = "OPT1_VALUE_RELEVANT"
        ''' <summary>
        ''' True only for a node written by SetProp since the XML was last loaded; a missing node or
        ''' a loaded value gives False.
        ''' </summary>
        Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
            Dim ExNode As Xml.XmlNode = _DocNodes(pProperty)
            If ExNode Is Nothing Then
                PropValueIsRelevant = False
            Else
                PropValueIsRelevant = (Not ExNode.Attributes(RelevantAttributeName) Is Nothing AndAlso ExNode.Attributes(RelevantAttributeName).Value = "TRUE")
            End If
        End Function

        ''' <summary>
        ''' Returns "" for a missing node. Otherwise the text is HTML-decoded and, for non-U_ enum
        ''' properties, parsed back into the interop enum by member name before being returned as a
        ''' String.
        ''' </summary>
        Public Function GetProp(ByVal pProperty As String, Optional ByVal pTranslateEnum As Boolean = True) As String
            Dim ExNode As Xml.XmlNode = _DocNodes(pProperty)
            If ExNode Is Nothing Then
                GetProp = ""
            Else
                GetProp = System.Web.HttpUtility.HtmlDecode(ExNode.InnerText)
            End If

            If pTranslateEnum AndAlso Not pProperty.StartsWith("U_") AndAlso IDoc.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                Dim type As System.Type = System.Type.GetType("SAPbobsCOM." & IDoc.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                GetProp = [Enum].Parse(type, GetProp)
            End If
        End Function

        ''' <summary>
        ''' Reports whether the node exists, not whether it was set by the caller; compare
        ''' PropValueIsRelevant.
        ''' </summary>
        Public Function PropExists(ByVal pProperty As String) As Boolean
            If _DocNodes(pProperty) Is Nothing Then
                PropExists = False
            Else
                PropExists = True
            End If
        End Function

        ''' <summary>
        ''' Removes only the first child with that name; nothing happens when it is absent.
        ''' </summary>
        Public Sub RemoveProp(ByVal pProperty As String)
            If PropExists(pProperty) Then
                _DocNodes.RemoveChild(_DocNodes(pProperty))
            End If
        End Sub

        ''' <summary>
        ''' Removing the attribute text leaves tags such as &lt;X &gt;, which remain well-formed
        ''' XML. ToString serves both GetAsXML and the second pass of Add and Update.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return StrCleanInnerXML(XMLDoc.InnerXml.Replace(RelevantAttributeName & "=""TRUE""", ""), False)
        End Function

        ''' <summary>
        ''' True when at least one of the 14 ship-to/bill-to tax-extension names is present on the
        ''' tax extension's current row; VerifUpdate then compares the address fields. On an empty
        ''' section, PropExists first creates an empty row in both the tax and address extensions.
        ''' </summary>
        Private Function UseRDR12() As Boolean
            Dim RetVal As Boolean = False
            For Each p In "StreetS, BlockS, BuildingS, CityS, ZipCodeS, StateS, CountryS, StreetB, BlockB, BuildingB, CityB, ZipCodeB, StateB, CountryB".Replace(" ", "").Split(",")
                If TaxExtension.PropExists(p) Then
                    RetVal = True : Exit For
                End If
            Next
            Return RetVal
        End Function

        ''' <summary>
        ''' A COM property passed to a ByRef parameter is copied in and written back after the call,
        ''' so assigning DocTaxProp updates the reloaded document's field. Returns True only when
        ''' the stored value differed from Val.
        ''' </summary>
        Private Function CheckAndUpdateTaxExtensionField(ByRef DocTaxProp As Object, ByVal Val As String) As Boolean
            If DocTaxProp <> Val Then
                DocTaxProp = Val
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Runs only after a successful Update. It reloads the saved document by key and compares
        ''' it with this XML. If anything differs, it changes the reloaded object and calls its
        ''' Update, and throws when that correction is refused.
        ''' </summary>
        Private Sub VerifUpdate()
            ' VerifUpdate : 
            '       Controle / Alerte / Corrige l'adresse de livraison du doc qui viens d'etre enregistre via
            '       le DI-Object serveur de composant (Lui seul bug sur les maj des champs de RDR12 (Adresse de livraison))
            Dim ToUpdate As Boolean = False
            Dim strDocEntry As String = GetProp("DocEntry")
            ' Si le docentry n'est pas en XML, on recupere celui apres le NEW
            Dim DocEntry As Integer = CInt(IIf(strDocEntry.Trim <> "", xVal(strDocEntry), _DocEntry))

            Dim NewDoc As Documents = SBOcomp.GetBusinessObject(DocType)
            NewDoc.GetByKey(DocEntry)

            ' Address fields are compared only when the caller's XML contains some tax-extension
            ' address field; otherwise the saved values are left alone.
            If UseRDR12() Then
                ' Each result is ORed into ToUpdate, so one differing field is enough to trigger
                ' the corrective Update below.
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.StreetS, TaxExtension.GetProp("StreetS"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.BlockS, TaxExtension.GetProp("BlockS"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.CityS, TaxExtension.GetProp("CityS"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.ZipCodeS, TaxExtension.GetProp("ZipCodeS"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.StateS, TaxExtension.GetProp("StateS"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.CountryS, TaxExtension.GetProp("CountryS"))

                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.StreetB, TaxExtension.GetProp("StreetB"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.BlockB, TaxExtension.GetProp("BlockB"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.CityB, TaxExtension.GetProp("CityB"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.ZipCodeB, TaxExtension.GetProp("ZipCodeB"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.StateB, TaxExtension.GetProp("StateB"))
                ToUpdate = ToUpdate Or CheckAndUpdateTaxExtensionField(NewDoc.TaxExtension.CountryB, TaxExtension.GetProp("CountryB"))
            End If

            ' Lines are matched by position: line i of the saved document is compared with row i
            ' of the XML, so both must keep the same order.
            With NewDoc.Lines
                For i As Integer = 0 To .Count - 1
                    .SetCurrentLine(i)
                    Lines.SetCurrentLine(i)

                    If .Quantity <> xVal(Lines.GetProp("Quantity")) Then
                        .Quantity = xVal(Lines.GetProp("Quantity"))
                        ToUpdate = True
                    End If
                Next
            End With

            ' CorrigeDoc is always called, so its line price, weight and header discount
            ' corrections apply even when no address or quantity differed.
            If CorrigeDoc(NewDoc) Then ToUpdate = True

            ' Finally releases the COM object even when the failed correction throws.
            Try
                If ToUpdate Then
                    AddLog(My.Application.Info.ProductName & " : SBOTools : XMLHelper.clsDocument : VerifUpdate : Adresses ou quantités incorrectes. Correction automatique.", AddLogLevels.Warning)
                    If NewDoc.Update <> 0 Then
                        Throw New Exception("Document enregistré, mais adresses ou quantités incorrectes et la correction automatique a échouée !" & vbNewLine & "Veuillez corriger manuellement l'adresse dans SAP Business One." & vbNewLine & vbNewLine & "Détail=" & SBOcomp.GetLastErrorDescription)
                    End If
                End If
            Finally
                System.Runtime.InteropServices.Marshal.ReleaseComObject(NewDoc)
            End Try
        End Sub
        ''' <summary>
        ''' Only lines whose U_IXVINOR_BDT_TYPE is "std" or "alt" are compared. Values are compared
        ''' only when the caller set them through SetProp, because PropValueIsRelevant ignores
        ''' loaded nodes. The function returns True when anything on pDoc was changed.
        ''' </summary>
        Private Function CorrigeDoc(ByRef pDoc As SAPbobsCOM.Documents)
            ' Any change made to pDoc below sets RetVal; VerifUpdate then saves the document.
            Dim RetVal As Boolean = False
            ' Declared outside the loop, so its value carries over from a sales-tree parent to the
            ' ingredient lines that follow it; only a later line that is not an ingredient resets
            ' it.
            Dim isStructure As Boolean = False

            With pDoc.Lines
                For i = 0 To .Count - 1
                    .SetCurrentLine(i)
                    Dim BDT_TYPE As String = .UserFields.Fields.Item("U_IXVINOR_BDT_TYPE").Value
                    Dim BDT_TREETYPE As BoItemTreeTypes = .TreeType


                    If BDT_TYPE = "std" OrElse BDT_TYPE = "alt" Then

                        ' A sales tree counts as a structure when the company row in OADM has
                        ' TreePricOn set to 'N' and OITT has no row with HideComp = 'Y' for this
                        ' item code.
                        If BDT_TREETYPE = BoItemTreeTypes.iSalesTree AndAlso GetSelect("SELECT 1 FROM OADM WHERE ""TreePricOn""= 'N' AND NOT EXISTS(SELECT 1 FROM OITT WHERE ""HideComp"" = 'Y' AND ""Code"" = '" & StrClean(.ItemCode, False) & "')") = "1" Then
                            isStructure = True
                        ElseIf BDT_TREETYPE <> BoItemTreeTypes.iIngredient Then
                            isStructure = False
                        End If

                        ' Worked cases: a structure parent is skipped and its ingredients are
                        ' checked; a non-structure parent is checked and its ingredients are
                        ' skipped. Lines of any other tree type are always checked.
                        If _
                            Not (BDT_TREETYPE = BoItemTreeTypes.iSalesTree AndAlso isStructure) AndAlso _
                            Not (BDT_TREETYPE = BoItemTreeTypes.iIngredient AndAlso Not isStructure) Then
                            Lines.SetCurrentLine(i)
                            Dim _LineTotal As String = ""
                            If Lines.PropValueIsRelevant("LineTotal") Then _LineTotal = Lines.GetProp("LineTotal")
                            Dim _DiscountPercent As String = ""
                            If Lines.PropValueIsRelevant("DiscountPercent") Then _DiscountPercent = Lines.GetProp("DiscountPercent")
                            Dim _UnitPrice As String = ""
                            If Lines.PropValueIsRelevant("UnitPrice") Then _UnitPrice = Lines.GetProp("UnitPrice")
                            Dim _Price As String = ""
                            If Lines.PropValueIsRelevant("Price") Then _Price = Lines.GetProp("Price")
                            ' A recalculation is triggered only when at least one caller-set value
                            ' differs from the saved one; values the caller did not set are never
                            ' compared.
                            If (_LineTotal <> "" AndAlso xVal(_LineTotal) <> .LineTotal) OrElse _
                                (_DiscountPercent <> "" AndAlso xVal(_DiscountPercent) <> .DiscountPercent) OrElse _
                                (_UnitPrice <> "" AndAlso xVal(_UnitPrice) <> .UnitPrice) OrElse _
                                (_Price <> "" AndAlso xVal(_Price) <> .Price) Then
                                ' An explicit "0" discount takes priority. With LineTotal 100 and
                                ' Quantity 4, UnitPrice and Price both become 25. Without
                                ' LineTotal, UnitPrice (or else Price) sets both prices, and
                                ' LineTotal becomes price times Quantity.
                                If _DiscountPercent = "0" Then
                                    If _LineTotal <> "" Then
                                        .LineTotal = xVal(_LineTotal)
                                        .DiscountPercent = 0
                                        .UnitPrice = .LineTotal / .Quantity
                                        .Price = .UnitPrice
                                    Else
                                        If _UnitPrice <> "" Then
                                            .UnitPrice = xVal(_UnitPrice)
                                            .Price = xVal(_UnitPrice)
                                        ElseIf _Price <> "" Then
                                            .Price = xVal(_Price)
                                            .UnitPrice = xVal(_Price)
                                        End If
                                        .DiscountPercent = 0
                                        .LineTotal = .UnitPrice * .Quantity
                                    End If
                                ElseIf _LineTotal <> "" Then
                                    .LineTotal = xVal(_LineTotal)
                                    ' When no discount was set, the saved document's own
                                    ' DiscountPercent is used in the formulas that follow.
                                    If _DiscountPercent <> "" Then .DiscountPercent = xVal(_DiscountPercent)
                                    .Price = .LineTotal / .Quantity
                                    If _UnitPrice = "" Then
                                        .UnitPrice = .LineTotal / .Quantity / (1 - .DiscountPercent / 100)
                                    Else
                                        .UnitPrice = xVal(_UnitPrice)
                                        .DiscountPercent = (1 - .LineTotal / .Quantity / .UnitPrice) * 100
                                    End If
                                Else
                                    ' No LineTotal given. UnitPrice 50 with discount 10 gives
                                    ' Price 45; Price 45 alone with discount 10 gives UnitPrice
                                    ' 50. LineTotal is then Price times Quantity.
                                    If _DiscountPercent <> "" Then .DiscountPercent = xVal(_DiscountPercent)
                                    If _UnitPrice <> "" Then
                                        .UnitPrice = xVal(_UnitPrice)
                                        .Price = .UnitPrice * (1 - .DiscountPercent / 100)
                                    ElseIf _Price <> "" Then
                                        .Price = xVal(_Price)
                                        .UnitPrice = .Price / (1 - .DiscountPercent / 100)
                                    End If
                                    .LineTotal = .Price * .Quantity
                                End If
                                RetVal = True
                            End If


                            ' Weight1 is corrected on its own, whether or not the prices were
                            ' recalculated.
                            If Lines.PropValueIsRelevant("Weight1") Then
                                Dim WeightStr As String = Lines.GetProp("Weight1")
                                If WeightStr <> "" AndAlso xVal(WeightStr) <> .Weight1 Then
                                    .Weight1 = xVal(WeightStr) : RetVal = True
                                End If
                            End If '.. verif Weight1

                        End If
                    End If
                Next i
            End With

            ' Header-level discount, compared only when the caller set it through the header
            ' SetProp.
            If PropValueIsRelevant("DiscountPercent") AndAlso pDoc.DiscountPercent <> xVal(GetProp("DiscountPercent")) Then
                pDoc.DiscountPercent = xVal(GetProp("DiscountPercent"))
                RetVal = True
            End If

            Return RetVal
        End Function

        ''' <summary>
        ''' Str gives non-negative numbers a leading space, so Series 12 is stored as " 12"; the
        ''' getter reads it back through xVal.
        ''' </summary>
        Public Property Series As Integer
            Get
                Return CInt(xVal(GetProp("Series")))
            End Get
            Set(value As Integer)
                SetProp("Series", Str(value))
            End Set
        End Property
        Public Property SeriesString As String
            Get
                Return GetProp("SeriesString")
            End Get
            Set(value As String)
                SetProp("SeriesString", value)
            End Set
        End Property
        Public Property AttachmentEntry As Integer
            Get
                Return CInt(xVal(GetProp("AttachmentEntry")))
            End Get
            Set(value As Integer)
                SetProp("AttachmentEntry", Str(value))
            End Set
        End Property
        ''' <summary>
        ''' Changing the code keeps DocType and AdmInfo/Object in step, because Add and Update
        ''' create objects from DocType while PreCheckBom reads the table from AdmInfo/Object.
        ''' </summary>
        Public Property DocObjectCode As Integer
            Get
                Return CInt(DocType)
            End Get
            Set(value As Integer)
                DocType = CType(value, BoObjectTypes)
                XMLDoc.SelectSingleNode("/BOM/BO/AdmInfo/Object").InnerText = value.ToString
            End Set
        End Property
        ''' <summary>
        ''' Replaces the whole XML with the DI API export of the given key, in import/export mode so
        ''' it can be sent back. The previous export type is restored afterwards, but XMLAsString
        ''' stays True. On failure the COM object is released and XMLDoc is left untouched.
        ''' </summary>
        Public Function GetByKey(pDocEntry As Integer) As Boolean
            Dispose()
            oDoc = SBOcomp.GetBusinessObject(DocType)
            GetByKey = oDoc.GetByKey(pDocEntry)
            If GetByKey Then
                Dim oldXmlExpType As BoXmlExportTypes = SBOcomp.XmlExportType
                SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode
                SBOcomp.XMLAsString = True
                XMLDoc.LoadXml(StrCleanInnerXML(oDoc.GetAsXML, False))
                SBOcomp.XmlExportType = oldXmlExpType
                _DocEntry = pDocEntry
                ' The sections are rebuilt because LoadXml replaced every node they pointed to.
                InitObjetsFromXML()
            Else
                Dispose()
            End If
        End Function
        ''' <summary>
        ''' Returns -1 when no document was fetched by GetByKey (or it was disposed); otherwise
        ''' returns the DI API result, 0 meaning success.
        ''' </summary>
        Public Function Cancel() As Integer
            If oDoc Is Nothing Then
                Return -1
            Else
                Return oDoc.Cancel
            End If
        End Function


        ''' <summary>
        ''' Creates a new document from the XML and returns the DI API code, 0 on success. PreCheck
        ''' messages are thrown unless bypassed. On failure with no message or an "Erreur interne"
        ''' message, it retries once with GetBusinessObjectFromXML. In two-pass mode, a successful
        ''' add is followed by an update from the full XML.
        ''' </summary>
        Public Function Add(Optional ByVal pByPassPrecheck As Boolean = False) As Integer
            If Not pByPassPrecheck Then
                Dim strCheck As String = PreCheck()
                If strCheck <> "" Then Throw New Exception(strCheck)
            End If

            ' Export type and XMLAsString are set and left set; the XML given to ReadXml and
            ' GetBusinessObjectFromXML is a string in import/export layout.
            SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode

            Dim NewDoc As Documents = SBOcomp.GetBusinessObject(DocType)
            SBOcomp.XMLAsString = True
            ' Clean works on a clone, so XMLDoc keeps its empty nodes for the second pass, which
            ' sends ToString.
            Dim tmpcpy As Xml.XmlDocument = XMLDoc.Clone
            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then Clean(tmpcpy.DocumentElement)
            Dim strXML = StrCleanInnerXMLForDIAPI(tmpcpy.InnerXml.Replace(RelevantAttributeName & "=""TRUE""", ""))
            NewDoc.Browser.ReadXml(strXML, 0)

            Add = NewDoc.Add()

            If Add <> 0 Then
                If SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Add : Echec d'enregistrement avec NewDoc.Browser.ReadXml+Add sans message d'erreur en retour. -> Tentative avec GetBusinessObjectFromXML", AddLogLevels.Warning)
                    SBOcomp.XMLAsString = True
                    ' The retry sends ToString, the uncleaned XML, even in two-pass mode.
                    NewDoc = SBOcomp.GetBusinessObjectFromXML(StrCleanInnerXMLForDIAPI(ToString), 0)

                    Add = NewDoc.Add
                End If
            End If
            If Add <> 0 Then
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Add failed : " & SBOcomp.GetLastErrorDescription, AddLogLevels.Errors)
            End If

            ' The second pass needs both a successful add and a successful fetch of the new key;
            ' its Update result then becomes the return value.
            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE AndAlso Add = 0 AndAlso NewDoc.GetByKey(SBOcomp.GetNewObjectKey) Then
                ' Voici la deuxieme passe en remplacment, qui renvoit un doc vide notament pour le ItemDescription !!
                NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(ToString), 0)

                Add = NewDoc.Update
                If Add <> 0 Then
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, AddLogLevels.Errors)
                End If
            End If
        End Function

        ''' <summary>
        ''' Element names Clean must keep even when empty. The list is filled lazily on first read
        ''' and holds only ShipToCode.
        ''' </summary>
        Private _colCleanException As New Collection
        Private ReadOnly Property colCleanException As Collection
            Get
                If _colCleanException.Count = 0 Then _colCleanException.Add("ShipToCode", "ShipToCode")
                Return _colCleanException
            End Get
        End Property

        ''' <summary>
        ''' Walks the tree depth-first and removes each child that has exactly one text child and
        ''' empty text, unless its name is listed in colCleanException. Other children are cleaned
        ''' recursively.
        ''' </summary>
        Private Sub Clean(ByRef Node As Xml.XmlNode)

            For Each ChildNode As Xml.XmlNode In Node.ChildNodes
                If ChildNode.ChildNodes.Count = 1 AndAlso ChildNode.FirstChild.NodeType = Xml.XmlNodeType.Text Then
                    If Not colCleanException.Contains(ChildNode.Name) AndAlso ChildNode.InnerText = "" Then
                        Node.RemoveChild(ChildNode)
                        ' Removing a node while For Each walks ChildNodes would upset the
                        ' enumeration, so the scan of this parent restarts from the beginning
                        ' after each removal.
                        Clean(Node) : Exit Sub
                    End If
                Else
                    Clean(ChildNode)
                End If
            Next

        End Sub

        ''' <summary>
        ''' Returns "" when the document passes; otherwise returns one line per problem, which Add
        ''' and Update throw as an exception message.
        ''' </summary>
        Public Function PreCheck() As String
            Dim RetVal As String
            RetVal = PreCheckBom()

            Return RetVal
        End Function

        ''' <summary>
        ''' For each line that states a TreeType, compares it with the item's tree type in OITT and
        ''' reports mismatches. For an existing document (a DocEntry is present), lines whose item
        ''' code is unchanged at the same LineNum are skipped.
        ''' </summary>
        Private Function PreCheckBom() As String
            Dim RetVal As String = ""

            Dim tablename = DI.Documents.ObjectTypeToTableName(XMLDoc.SelectSingleNode("/BOM/BO/AdmInfo/Object").InnerText)
            Dim DocEntry = ""
            If (XMLDoc.SelectSingleNode("/BOM/BO/Documents/row/DocEntry") IsNot Nothing) Then
                DocEntry = XMLDoc.SelectSingleNode("/BOM/BO/Documents/row/DocEntry").InnerText
            End If

            Dim ItemCodeByLineNum As New Dictionary(Of Integer, String)
            If DocEntry <> "" Then
                Using DICompany As New DI.BusinessObjectManager(Nothing)
                    Dim rs As Recordset = DICompany.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' The line table name is the header table name with "1" appended. Its LineNum
                    ' and ItemCode values are what "unchanged" is measured against.
                    rs.DoQuery("SELECT ""LineNum"", ""ItemCode"" from " & tablename & "1 where ""DocEntry""=" & CInt(xVal(DocEntry)).ToString)
                    While Not rs.EoF
                        ItemCodeByLineNum.Add(CInt(rs.Fields.Item(0).Value), CStr(rs.Fields.Item(1).Value))
                        rs.MoveNext()
                    End While
                End Using
            End If

            For Each RowNode As Xml.XmlNode In XMLDoc.SelectNodes("/BOM/BO/Document_Lines/row")
                Dim ItemCodeNode As Xml.XmlNode = RowNode.SelectSingleNode("./ItemCode")
                Dim TreeTypeNode As Xml.XmlNode = RowNode.SelectSingleNode("./TreeType")
                Dim LineNumNode As Xml.XmlNode = RowNode.SelectSingleNode("./LineNum")
                Dim ItemCode As String = ""
                Dim LineNum As Integer = -1
                Dim TypeDocLigne As String = ""
                If Not ItemCodeNode Is Nothing Then ItemCode = ItemCodeNode.InnerText
                If Not TreeTypeNode Is Nothing Then TypeDocLigne = TreeTypeNode.InnerText
                ' A row without LineNum keeps -1, which never matches a stored line, so it is
                ' always checked.
                If Not LineNumNode Is Nothing Then LineNum = CInt(LineNumNode.InnerText)

                ' Both the short codes and the enum member names are accepted, since either may
                ' have been written; any other value is compared as "N".
                If TypeDocLigne <> "" Then
                    Select Case TypeDocLigne
                        Case "T", "iTemplateTree"
                            TypeDocLigne = "T"
                        Case "S", "iSalesTree"
                            TypeDocLigne = "S"
                        Case "I", "iIngredient"
                            TypeDocLigne = "I"
                        Case Else
                            TypeDocLigne = "N"
                    End Select

                    If ItemCodeByLineNum.ContainsKey(LineNum) AndAlso ItemCodeByLineNum(LineNum) = ItemCode Then
                        'Les articles n'ont pas change, on ne verifie rien
                    ElseIf ItemCode = "" OrElse TypeDocLigne = "I" OrElse TypeDocLigne = "T" Then
                        'Ne change pas le type de document
                    Else
                        Dim TypeOITT = GetSelect("SELECT ""TreeType"" from OITT where ""Code""='" & StrClean(ItemCode, False) & "'")
                        ' Keeps the last character and turns an empty result into "N": "" gives
                        ' "N", "S" gives "S".
                        TypeOITT = Right("N" & TypeOITT, 1)
                        ' Item tree types P and A are compared as N, and a T item on a plain N
                        ' line is accepted too.
                        If TypeOITT = "P" OrElse TypeOITT = "A" Then TypeOITT = "N"
                        If TypeOITT = "T" AndAlso TypeDocLigne = "N" Then
                            TypeOITT = "N"
                        End If

                        If TypeOITT <> TypeDocLigne Then
                            RetVal &= "Catégorie de nomenclature invalide pour l'article " & RowNode.SelectSingleNode("./ItemCode").InnerText & " dans le document (OITT : " & TypeOITT & ";Document : " & TypeDocLigne & ")." & vbNewLine
                        End If

                    End If
                End If

            Next

            Return RetVal
        End Function


        ''' <summary>
        ''' Updates the existing document from the XML and returns the DI API code, 0 on success. A
        ''' failure with no message or an "Erreur interne" message is retried with a fresh object
        ''' through Browser.ReadXml. Two-pass mode repeats this with the full XML. VerifUpdate runs
        ''' after any successful update and may throw.
        ''' </summary>
        Public Function Update(Optional ByVal pAutoVerif As Boolean = True, Optional ByVal pByPassPrecheck As Boolean = False) As Integer
            ' Version XML path
            ' #################
            ' Reason : DI compi V9(et 10 ?) gets boBridgeError if a "line" is deleted (row exists with attribute tobedeleted=Y, or only a subset of the properties is loaded and if object has default values
            ' bad behavior : all object properties that is not present in the xml (but default values should be preserved. notably adressname in adrdocument polaris)
            ' Ref SAP_BUG_ID=DI91306270

            Dim TmpFile As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\~OPT1" & Format(Date.Now, "yyyyMMddhhmmssffff") & ".TMP"

            If Not pByPassPrecheck Then
                Dim strCheck As String = PreCheck()
                If strCheck <> "" Then Throw New Exception(strCheck)
            End If

            SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode

            Dim NewDoc As Documents = SBOcomp.GetBusinessObject(DocType)
            SBOcomp.XMLAsString = True
            Dim tmpcpy As Xml.XmlDocument = XMLDoc.Clone
            If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then Clean(tmpcpy.DocumentElement)

            ' The first attempt sends the relevance-stripped clone, which Clean has emptied of
            ' blank leaves in two-pass mode.
            Update = NewDoc.UpdateFromXML(StrCleanInnerXMLForDIAPI(tmpcpy.InnerXml.Replace(RelevantAttributeName & "=""TRUE""", "")))
            If Update <> 0 Then
                If SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : Echec d'enregistrement avec NewDoc.UpdateFromXML sans message d'erreur en retour. -> Tentative avec NewDoc.Browser.ReadXML+Update", AddLogLevels.Warning)
                    NewDoc = SBOcomp.GetBusinessObject(DocType)  '.. required to be reinit the NewDoc (failed), or 2334 : Line numbers are not in a correct order, but are in an ascending order
                    SBOcomp.XMLAsString = True
                    NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(tmpcpy.InnerXml.Replace(RelevantAttributeName & "=""TRUE""", "")), 0)
                    Update = NewDoc.Update
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : La tentative avec NewDoc.Browser.ReadXML a " & CStr(IIf(Update = 0, "réussie.", "échouée")), AddLogLevels.Warning)
                End If
            End If
            If Update <> 0 Then
                AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, AddLogLevels.Errors)
            Else
                If SaveMode = enXmlSaveMode.En2_Passe_CorrectionBugSAP_NULL_VIDE Then
                    AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : Deuxieme passe avec nodes vides explicites, pour vidage des champs autoalimenter par B1 (ItemDescription par exemple)", AddLogLevels.Debug)
                    ' The second pass sends ToString, built from the original XMLDoc, so nodes
                    ' left empty on purpose now reach the DI API.
                    Update = NewDoc.UpdateFromXML(StrCleanInnerXMLForDIAPI(ToString))
                    If Update <> 0 Then
                        If SBOcomp.GetLastErrorDescription = "" OrElse SBOcomp.GetLastErrorDescription.Contains("Erreur interne") Then
                            AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : Echec d'enregistrement (2ème passe) avec NewDoc.UpdateFromXML sans message d'erreur en retour. -> Tentative avec NewDoc.Browser.ReadXML+Update", AddLogLevels.Warning)
                            NewDoc = SBOcomp.GetBusinessObject(DocType)  '.. required to be reinit the NewDoc (failed), or 2334 : Line numbers are not in a correct order, but are in an ascending order
                            SBOcomp.XMLAsString = True
                            NewDoc.Browser.ReadXml(StrCleanInnerXMLForDIAPI(ToString), 0)
                            Update = NewDoc.Update
                            AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update : La tentative avec NewDoc.Browser.ReadXML (2ème passe) a " & CStr(IIf(Update = 0, "réussie.", "échouée")), AddLogLevels.Warning)
                        End If
                    End If
                    If Update <> 0 Then
                        AddLog(My.Application.Info.ProductName & " : XMLHelper.clsDocument.Update failed : " & SBOcomp.GetLastErrorDescription, AddLogLevels.Errors)
                    End If
                End If
                ' Reached in both save modes whenever the last update returned 0.
                If Update = 0 Then VerifUpdate()
            End If

            Return Update
        End Function

        ''' <summary>
        ''' Same text as ToString: the current XML without relevance markers.
        ''' </summary>
        Public Function GetAsXML() As String
            GetAsXML = ToString()
        End Function

        ''' <summary>
        ''' The current XMLAsString setting decides whether pXML is XML text or a file path.
        ''' </summary>
        Public Sub LoadFromXML(ByVal pXML As String)
            If SBOcomp.XMLAsString Then
                LoadFromXMLString(pXML)
            Else
                LoadFromXMLFile(pXML)
            End If
        End Sub

        ''' <summary>
        ''' Text is passed through StrCleanInnerXML before parsing; the sections are then rebuilt on
        ''' the new tree.
        ''' </summary>
        Public Sub LoadFromXMLString(ByVal pXMLString As String)
            XMLDoc.LoadXml(StrCleanInnerXML(pXMLString, False))
            InitObjetsFromXML()
        End Sub

        ''' <summary>
        ''' A file is loaded as-is, without the StrCleanInnerXML step used for strings.
        ''' </summary>
        Public Sub LoadFromXMLFile(ByVal pFile As String)
            XMLDoc.Load(pFile)
            InitObjetsFromXML()
        End Sub

    End Class
#Region "Groupement de données réapparraissants"

    ''' <summary>
    ''' Header user-field access that forwards to the document's SetProp/GetProp, so U_ type lookup
    ''' and date formatting apply.
    ''' </summary>
    Public Class clsEnteteUserFields

        Private ReadOnly Entete As clsDocument

        Public Sub New(ByVal pEntete As clsDocument)
            Entete = pEntete
        End Sub

        Public Sub SetField(ByVal pUserFieldName As String, ByVal pVal As String)
            Entete.SetProp(pUserFieldName, pVal)
        End Sub

        Public Function GetField(ByVal pUserFieldName As String) As String
            GetField = Entete.GetProp(pUserFieldName)
        End Function

    End Class

    ''' <summary>
    ''' Base for the row-based sections. _Rows is the section node selected once at construction,
    ''' _Row the current row, _Table the database table queried for user-field types, and _Type the
    ''' interface used for enum and DateTime reflection. Most members first make sure a current row
    ''' exists, creating row 0 in an empty section.
    ''' </summary>
    Public MustInherit Class clsObjectWithRows
        Protected ReadOnly Doc As clsDocument
        Protected _Rows As Xml.XmlNode
        Protected _Row As Xml.XmlNode = Nothing
        Protected _Table As String
        Protected _Type As System.Type
        ''' <summary>
        ''' Field initializers run before the constructor body, so UserFields already refers to this
        ''' object while it is still being built.
        ''' </summary>
        Public UserFields As New clsObjectUserFields(Me)

        ''' <summary>
        ''' -1 until a row is selected or added.
        ''' </summary>
        Private _CurrentLine As Integer = -1
        ''' <summary>
        ''' Counts only the "row" children of the section node.
        ''' </summary>
        Public Overridable Function Count() As Integer
            Return _Rows.SelectNodes("row").Count
        End Function

        ''' <summary>
        ''' The setter is private and raises CurrentLine_Changed, which clsDocumentLines uses to
        ''' build a new batch-number view for each line.
        ''' </summary>
        Public Property CurrentLine As Integer
            Get
                Return _CurrentLine
            End Get
            Private Set(value As Integer)
                _CurrentLine = value
                CurrentLine_Changed()
            End Set
        End Property

        Public Sub New(pDoc As clsDocument, pXPath As String, pTable As String, pType As System.Type)
            Doc = pDoc
            _Rows = pDoc.XMLDoc.SelectSingleNode(pXPath)
            _Table = pTable
            _Type = pType
        End Sub

        ''' <summary>
        ''' Same conversions as the header SetProp, except that user-field types come from _Table
        ''' and DateTime input gets no "#" retry, so CDate throws on text it cannot parse. Writing
        ''' to a section with no current row first selects row 0, creating it when the section is
        ''' empty.
        ''' </summary>
        Public Overridable Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
            Static rs As Recordset = Nothing
            Static SBOob As SBObob = SBOcomp.GetBusinessObject(BoObjectTypes.BoBridge)
            Static htUFTypes As Hashtable = Nothing
            Dim NodeCurrent As Xml.XmlNode
            Dim newVal As String = pVal

            If newVal.Trim <> "" Then
                ' Si UserField : recherche du type de celui-ci et reformattage de la date
                If pReformatDate AndAlso pProperty.StartsWith("U_") Then
                    If htUFTypes Is Nothing Then htUFTypes = New Hashtable
                    If Not htUFTypes.ContainsKey(pProperty) Then
                        If rs Is Nothing Then
                            rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                            ' Quoted table name; the empty result only supplies column metadata,
                            ' cached per instance like the header version.
                            rs.DoQuery("SELECT * FROM """ & _Table & """ WHERE 1=2")
                        End If
                        htUFTypes.Add(pProperty, rs.Fields.Item(pProperty).Type)
                    End If
                    If pReformatDate AndAlso CInt(htUFTypes(pProperty)) = 3 Then
                        If CDate(newVal) = #12/30/1899# OrElse CDate(newVal) = Date.MinValue Then
                            newVal = ""
                        Else
                            newVal = Date2Str(CDate(newVal))
                        End If
                    End If
                ElseIf pTranslateEnum AndAlso _Type.GetProperty(pProperty).PropertyType.Name.EndsWith("Enum") Then
                    Dim type As System.Type = System.Type.GetType("SAPbobsCOM." & _Type.GetProperty(pProperty).PropertyType.Name & ",Interop.SAPbobsCOM", False, True)
                    Try
                        newVal = [Enum].GetName(type, SBOob.ConvertValidValueToEnumValue(_Type.GetProperty(pProperty).PropertyType.Name, newVal))
                    Catch ex As Exception
                        AddLog("XMLHelper.clsDocument.SetProp(" & pProperty & "," & pVal & ") : ConvertValidValueToEnumValue a échoué, on considère que c'est une EnumValue qui a été transmise ; pour de meilleurs performance, systématiquement envoyer la valeur présente en base et non la valeur de la EnumValue. (" & ex.Message & ")", AddLogLevels.Errors)
                        newVal = [Enum].GetName(type, CInt(newVal))
                    End Try
                ElseIf pReformatDate AndAlso _Type.GetProperty(pProperty).PropertyType.Name = "DateTime" Then
                    If CDate(newVal) = #12/30/1899# OrElse CDate(newVal) = Date.MinValue Then
                        newVal = ""
                    Else
                        newVal = Date2Str(CDate(newVal))
                    End If
                End If
            End If
            ' /Si UserField

            ' Si la ligne courante n'est pas initialiser, la mettre au 1er element ou creer cette ligne si elle n'existe pas
            If _Row Is Nothing Then SetCurrentLine(0)
            ' Indexing by name finds the first element of that name on the current row.
            NodeCurrent = _Row(pProperty)
            If NodeCurrent Is Nothing Then
                NodeCurrent = Doc.XMLDoc.CreateNode(Xml.XmlNodeType.Element, pProperty, "")
                NodeCurrent.InnerText = newVal
                _Row.AppendChild(NodeCurrent)
            Else
                NodeCurrent.InnerText = newVal
            End If
            NodeCurrent.Attributes.RemoveAll()
            NodeCurrent.Attributes.Append(Doc.XMLDoc.CreateAttribute(clsDocument.RelevantAttributeName))
            NodeCurrent.Attributes(clsDocument.RelevantAttributeName).Value = "TRUE"
        End Sub
        ''' <summary>
        ''' Same rule as the header version, applied to the current row.
        ''' </summary>
        Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
            ' Si la ligne courante n'est pas initialiser, la mettre au 1er element ou creer cette ligne si elle n'existe pas
            If _Row Is Nothing Then SetCurrentLine(0)
            Dim NodeCurrent As Xml.XmlNode = _Row(pProperty)
            If NodeCurrent Is Nothing Then
                PropValueIsRelevant = False
            Else
                PropValueIsRelevant = (Not NodeCurrent.Attributes(clsDocument.RelevantAttributeName) Is Nothing AndAlso NodeCurrent.Attributes(clsDocument.RelevantAttributeName).Value = "TRUE")
            End If
        End Function

        ''' <summary>
        ''' Unlike the header GetProp, this returns the raw inner text, with no HTML decoding and no
        ''' enum parsing.
        ''' </summary>
        Public Function GetProp(ByVal pProperty As String) As String
            ' Si la ligne courante n'est pas initialiser, la mettre au 1er element ou creer cette ligne si elle n'existe pas
            If _Row Is Nothing Then SetCurrentLine(0)
            Dim NodeCurrent As Xml.XmlNode = _Row(pProperty)
            If NodeCurrent Is Nothing Then
                GetProp = ""
            Else
                GetProp = NodeCurrent.InnerText
            End If
        End Function

        Public Function PropExists(ByVal pProperty As String) As Boolean
            ' Si la ligne courante n'est pas initialiser, la mettre au 1er element ou creer cette ligne si elle n'existe pas
            If _Row Is Nothing Then SetCurrentLine(0)
            If _Row(pProperty) Is Nothing Then
                PropExists = False
            Else
                PropExists = True
            End If
        End Function

        Public Sub RemoveProp(ByVal pProperty As String)
            ' Si la ligne courante n'est pas initialiser, la mettre au 1er element ou creer cette ligne si elle n'existe pas
            If _Row Is Nothing Then SetCurrentLine(0)
            If PropExists(pProperty) Then
                _Row.RemoveChild(_Row(pProperty))
            End If
        End Sub

        Public Overridable Sub CurrentLine_Changed()
        End Sub

        ''' <summary>
        ''' Appends a new empty row and makes it current; setting CurrentLine raises
        ''' CurrentLine_Changed.
        ''' </summary>
        Public Overridable Sub Add()
            _Row = Doc.XMLDoc.CreateNode(Xml.XmlNodeType.Element, "row", "")
            _Rows.AppendChild(_Row)
            CurrentLine = Count() - 1
        End Sub
        Public Overridable Sub Delete()
            ' Safe fonction ; Can be used in loop without care
            ' The classical while ... loop Usage without check <if GoodLine = 0 then ,,, count--,,,> giving a bug if last line is concerned
            _Rows.RemoveChild(_Row)
            ' The cursor keeps its index, or drops to the new last row when the last row was
            ' removed: with 3 rows, deleting index 2 leaves CurrentLine at 1. Deleting the only
            ' row gives -1 and a Nothing _Row, and the next access re-creates row 0.
            CurrentLine = CInt(Min(_CurrentLine, Count() - 1))
            _Row = _Rows.SelectNodes("row").Item(_CurrentLine)
        End Sub

        ''' <summary>
        ''' Row 0 is created only when the section is empty. Any other index past the end leaves
        ''' _Row as Nothing, because XmlNodeList.Item returns Nothing out of range.
        ''' </summary>
        Public Overridable Sub SetCurrentLine(ByVal pIndex As Integer)
            ' Check before if the currentLine can be set
            '   - pindex=0 and ...Count=0
            '           ==> create line if does not exists
            If pIndex = 0 AndAlso Count() = 0 Then Add()
            _Row = _Rows.SelectNodes("row").Item(pIndex)
            CurrentLine = pIndex
        End Sub

        ''' <summary>
        ''' Linear search for the first row whose named child has exactly this text. Any error,
        ''' including the "Not found" raised on request, is rethrown wrapped in a message that names
        ''' the field and value.
        ''' </summary>
        Public Overridable Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            Dim Index As Integer = 0
            Dim GoodLine As Boolean = False
            Try
                Dim ExtractNode As Xml.XmlNode
                Dim MaxLines As Integer = Count()
                While Index < MaxLines AndAlso GoodLine = False
                    ExtractNode = _Rows.SelectNodes("row").Item(Index)(pFieldName)
                    If ExtractNode IsNot Nothing Then
                        ' Check if this line is the good line
                        GoodLine = (ExtractNode.InnerText = pFieldValue)
                    End If

                    'Try next line before the end of the available lines
                    If Not GoodLine Then Index += 1
                End While
                If GoodLine Then
                    SetCurrentLine(Index)
                    SetCurrentLineByField = True
                Else
                    If pExceptionIfNotFound Then Throw New Exception("Not found")
                    SetCurrentLineByField = False
                End If
            Catch ex As Exception
                Throw New Exception(pFieldName & " " & pFieldValue & " not found : " & ex.Message & ex.StackTrace, ex)
            End Try
        End Function
        ''' <summary>
        ''' Same search as SetCurrentLineByField, except a row must match both fields; a row lacking
        ''' the second field does not match.
        ''' </summary>
        Public Overridable Function SetCurrentLineBy2Fields(pField1Name As String, pField1Value As String, pField2Name As String, pField2Value As String, Optional pExceptionIfNotFound As Boolean = False) As Boolean
            Dim Index As Integer = 0
            Dim GoodLine As Boolean = False
            Try
                Dim ExtractNode As Xml.XmlNode
                Dim MaxLines As Integer = Count()
                While Index < MaxLines AndAlso GoodLine = False
                    ExtractNode = _Rows.SelectNodes("row").Item(Index)(pField1Name)
                    If ExtractNode IsNot Nothing Then
                        ' Check if this line is the good line
                        GoodLine = (ExtractNode.InnerText = pField1Value)
                    End If

                    If GoodLine Then
                        ' Check next field in the good line
                        ExtractNode = _Rows.SelectNodes("row").Item(Index)(pField2Name)
                        If ExtractNode Is Nothing Then
                            GoodLine = False
                        Else
                            GoodLine = (ExtractNode.InnerText = pField2Value)
                        End If
                    End If

                    'Try next line before the end of the available lines
                    If Not GoodLine Then Index += 1
                End While
                If GoodLine Then
                    SetCurrentLine(Index)
                    SetCurrentLineBy2Fields = True
                Else
                    If pExceptionIfNotFound Then Throw New Exception("Not found")
                    SetCurrentLineBy2Fields = False
                End If
            Catch ex As Exception
                Throw New Exception(pField1Name & "=" & pField1Value & " + " & pField2Name & "=" & pField2Value & "  not found : " & ex.Message & ex.StackTrace, ex)
            End Try
        End Function

        ''' <summary>
        ''' Indices are taken from ChildNodes, not from the row list. With rows A, B, C and C
        ''' current, moving to index 0 gives C, A, B and sets CurrentLine to 0; _Row still refers to
        ''' C.
        ''' </summary>
        Public Overridable Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            ' Safe fonction, checked is done in InsertBefore in order to avoid header move
            _Rows.InsertBefore(_Rows.ChildNodes.Item(_CurrentLine), _Rows.ChildNodes.Item(pIndex))
            CurrentLine = pIndex
        End Sub

        ''' <summary>
        ''' An index past the last child makes the reference node Nothing, so InsertBefore appends
        ''' the new row at the end; CurrentLine is still set to pIndex.
        ''' </summary>
        Public Overridable Sub InsertToIndex(ByVal pIndex As Integer)
            ' Safe fonction, checked is done in InsertBefore in order to avoid header move
            _Row = Doc.XMLDoc.CreateNode(Xml.XmlNodeType.Element, "row", "")
            _Rows.InsertBefore(_Row, _Rows.ChildNodes.Item(pIndex))
            CurrentLine = pIndex
        End Sub

        ''' <summary>
        ''' Visits every row and removes its LineNum unless LineStatus is bost_Close, so rows with
        ''' that status keep their number.
        ''' </summary>
        Public Overridable Sub RemoveAllLineNum()
            For i As Integer = 0 To Count() - 1
                SetCurrentLine(i)
                'Retirer LineNum sur les lignes produites
                If GetProp("LineStatus") <> "bost_Close" Then RemoveProp("LineNum")
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Forwards user-field access to the owning section's current row, through that section's
    ''' overridable SetProp.
    ''' </summary>
    Public Class clsObjectUserFields

        Private ReadOnly ParentObject As clsObjectWithRows

        Public Sub New(pParentObject As clsObjectWithRows)
            ParentObject = pParentObject
        End Sub

        Public Sub SetField(pUserFieldName As String, pVal As String)
            ParentObject.SetProp(pUserFieldName, pVal)
        End Sub

        Public Function GetField(pUserFieldName As String) As String
            Return ParentObject.GetProp(pUserFieldName)
        End Function

    End Class
#End Region
#Region "Classe de base"

    ''' <summary>
    ''' Document_Lines section; user-field types are read from QUT1. Each change of the current line
    ''' replaces BatchNumbers with a view tied to that line index.
    ''' </summary>
    Public Class clsDocumentLines
        Inherits clsObjectWithRows

        Public Expenses As clsLinesAdditionalExpenses
        Public GlobalBatchNumbers As clsGlobalBatchNumbers
        Public BatchNumbers As clsLineBatchNumbers

        ''' <summary>
        ''' Per-line view over the shared batch section. BaseLineNumber is the line's index when the
        ''' view was built, not its LineNum. The first SetProp appends a new batch row carrying that
        ''' number; reads before that return "" or False. A fresh view is built on every line
        ''' change, so setting values after returning to a line appends another batch row.
        ''' </summary>
        Public Class clsLineBatchNumbers

            Private _GlobalBatchNumbers As clsGlobalBatchNumbers
            Private _BaseLineNumber As Object = -1
            Friend ReadOnly Property BaseLineNumber As Integer
                Get
                    Return _BaseLineNumber
                End Get
            End Property

            Private _Line As clsDocumentLines
            Protected ReadOnly Property Line As clsDocumentLines
                Get
                    Return _Line
                End Get
            End Property

            Public Sub New(pLine As clsDocumentLines)
                _Line = pLine
                _GlobalBatchNumbers = _Line.Doc.Lines_BatchNumbers
                _BaseLineNumber = _Line.CurrentLine
            End Sub

            Private _Initialized As Boolean = False
            Public Sub SetProp(ByVal pProperty As String, ByVal pVal As String, Optional ByVal pTranslateEnum As Boolean = True, Optional ByVal pReformatDate As Boolean = True)
                If Not _Initialized Then Add()
                ' Writes to the shared section's current row, which is the row Add created as long
                ' as nothing else has moved that cursor.
                _GlobalBatchNumbers.SetProp(pProperty, pVal, pTranslateEnum, pReformatDate)
            End Sub

            Public Function PropValueIsRelevant(ByVal pProperty As String) As Boolean
                If Not _Initialized Then Return False
                Return _GlobalBatchNumbers.PropValueIsRelevant(pProperty)
            End Function

            Public Function GetProp(ByVal pProperty As String) As String
                If Not _Initialized Then Return ""
                Return _GlobalBatchNumbers.GetProp(pProperty)
            End Function

            Public Sub Add()
                _GlobalBatchNumbers.Add()
                _GlobalBatchNumbers.SetProp("BaseLineNumber", BaseLineNumber.ToString)
                _Initialized = True
            End Sub

            Public Property BatchNumber As String
                Get
                    Return GetProp("BatchNumber")
                End Get
                Set(value As String)
                    SetProp("BatchNumber", value)
                End Set
            End Property


            Public Property Quantity As String
                Get
                    Return GetProp("Quantity")
                End Get
                Set(value As String)
                    SetProp("Quantity", value)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Expenses is built on the document-wide Document_LinesAdditionalExpenses section, not on
        ''' one line; GlobalBatchNumbers is re-pointed by InitSousObjets once the batch section
        ''' exists.
        ''' </summary>
        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/Document_Lines", "QUT1", GetType(IDocument_Lines))
            Expenses = New clsLinesAdditionalExpenses(pDoc)
            GlobalBatchNumbers = pDoc.Lines_BatchNumbers
        End Sub

        ''' <summary>
        ''' Matches the LineNum text, so rows created with Add and never given a LineNum are not
        ''' found.
        ''' </summary>
        Public Function SetCurrentLineByNum(ByVal LineNum As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByNum = SetCurrentLineByField("LineNum", LineNum.ToString, pExceptionIfNotFound)
        End Function

        Public Overrides Sub CurrentLine_Changed()
            MyBase.CurrentLine_Changed()
            BatchNumbers = New clsLineBatchNumbers(Me)
        End Sub

    End Class

    ''' <summary>
    ''' Header additional expenses in DocumentsAdditionalExpenses; user-field types are read from
    ''' QUT3.
    ''' </summary>
    Public Class clsAdditionalExpenses

        Inherits clsObjectWithRows

        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/DocumentsAdditionalExpenses", "QUT3", GetType(IDocumentsAdditionalExpenses))
        End Sub

        Public Function SetCurrentLineByExpenseCode(ByVal ExpenseCode As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByExpenseCode = SetCurrentLineByField("ExpenseCode", ExpenseCode.ToString, pExceptionIfNotFound)
        End Function

        Public Property ExpenseCode() As Integer
            Get
                Return xVal(GetProp("ExpenseCode"))
            End Get

            Set(ByVal Value As Integer)
                SetProp("ExpenseCode", CStr(Value))
            End Set
        End Property

        Public Property LineTotal() As Double
            Get
                Return xVal(GetProp("LineTotal"))
            End Get

            Set(ByVal Value As Double)
                ' Str adds a leading space to non-negative values, as in the Series property.
                SetProp("LineTotal", Str(Value))
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Line-level expenses for all lines, in one Document_LinesAdditionalExpenses section;
    ''' user-field types are read from QUT2.
    ''' </summary>
    Public Class clsLinesAdditionalExpenses
        Inherits clsObjectWithRows

        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/Document_LinesAdditionalExpenses", "QUT2", GetType(IDocument_LinesAdditionalExpenses))
        End Sub

        Public Function SetCurrentLineByExpenseCode(ByVal ExpenseCode As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByExpenseCode = SetCurrentLineByField("ExpenseCode", ExpenseCode.ToString, pExceptionIfNotFound)
        End Function

        ''' <summary>
        ''' The second key is the row's LineNumber element, compared as text.
        ''' </summary>
        Public Function SetCurrentLineByExpenseCodeLineNum(ByVal ExpenseCode As Integer, ByVal LineNum As Integer, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByExpenseCodeLineNum = SetCurrentLineBy2Fields("ExpenseCode", ExpenseCode.ToString, "LineNumber", LineNum.ToString, pExceptionIfNotFound)
        End Function

        Public Property ExpenseCode() As Integer
            Get
                Return xVal(GetProp("ExpenseCode"))
            End Get

            Set(ByVal Value As Integer)
                SetProp("ExpenseCode", CStr(Value))
            End Set
        End Property

        Public Property LineTotal() As Double
            Get
                Return xVal(GetProp("LineTotal"))
            End Get

            Set(ByVal Value As Double)
                SetProp("LineTotal", Str(Value))
            End Set
        End Property

    End Class

#End Region
#Region "Classe complexe"

    ''' <summary>
    ''' Keeps its rows and cursor in step with AddressExtension. Every structural override acts on
    ''' this section and then calls the address overload with True. That overload acts only on its
    ''' own base, so the two classes never call each other back and forth: Add here runs MyBase.Add,
    ''' then the address Add(True) runs only its base Add.
    ''' </summary>
    Public Class clsTaxExtension
        Inherits clsObjectWithRows

        Private _AddressExtension As clsAddressExtension = Nothing
        Private _htCorresp As Hashtable = Nothing

        Public Sub New(ByVal pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/TaxExtension", "QUT12", GetType(ITaxExtension))
            pDoc.AddressExtension = New clsAddressExtension(pDoc, Me)
            _AddressExtension = pDoc.AddressExtension
            _htCorresp = pDoc.htCorrespTaxAdr
        End Sub

        ''' <summary>
        ''' "StreetNo…" names are stored only on the address side, as BillToStreetNo when they end
        ''' in "B" and ShipToStreetNo otherwise. Other names are stored here and, when mapped,
        ''' copied to the address field. For "CityS" = "X", ShipToCity is set, the address side
        ''' finds CityS already "X", and the copy stops there.
        ''' </summary>
        Public Overrides Sub SetProp(pProperty As String, pVal As String, Optional pTranslateEnum As Boolean = True, Optional pReformatDate As Boolean = True)

            ' Nothing becomes "" so the Trim in the base SetProp does not fail.
            If pVal Is Nothing Then pVal = ""

            If pProperty.StartsWith("StreetNo", StringComparison.CurrentCultureIgnoreCase) Then
                ' Pour la table TaxExtension, dès que l'on trouve un attribut commencant par "StreetNo",
                ' on le repercute dans le champ correspondant de AddressExtension (BillToStreetNo / ShipToStreetNo)
                If pProperty.EndsWith("B", StringComparison.CurrentCultureIgnoreCase) Then
                    _AddressExtension.SetProp("BillToStreetNo", pVal, pTranslateEnum, pReformatDate)
                Else
                    _AddressExtension.SetProp("ShipToStreetNo", pVal, pTranslateEnum, pReformatDate)
                End If
            Else
                MyBase.SetProp(pProperty, pVal, pTranslateEnum, pReformatDate)
                If _htCorresp.ContainsKey(pProperty) Then
                    Dim AddressProperty As String = _htCorresp(pProperty)
                    If _AddressExtension.GetProp(AddressProperty) <> GetProp(pProperty) Then
                        _AddressExtension.SetProp(_htCorresp(pProperty), pVal, pTranslateEnum, pReformatDate)
                    End If
                End If

            End If

        End Sub

        Public Overrides Sub Add()
            MyBase.Add()
            _AddressExtension.Add(True)
        End Sub
        Public Overloads Sub Add(ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.Add()
            Else
                Add()
            End If
        End Sub
        Public Overrides Sub Delete()
            MyBase.Delete()
            _AddressExtension.Delete(True)
        End Sub
        Public Overloads Sub Delete(ByVal pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.Delete()
            Else
                Delete()
            End If
        End Sub
        Public Overrides Sub SetCurrentLine(ByVal pIndex As Integer)
            MyBase.SetCurrentLine(pIndex)
            _AddressExtension.SetCurrentLine(pIndex, True)
        End Sub
        Public Overloads Sub SetCurrentLine(ByVal pIndex As Integer, pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.SetCurrentLine(pIndex)
            Else
                SetCurrentLine(pIndex)
            End If
        End Sub

        Public Overrides Sub InsertToIndex(ByVal pIndex As Integer)
            MyBase.InsertToIndex(pIndex)
            _AddressExtension.InsertToIndex(pIndex, True)
        End Sub
        Public Overloads Sub InsertToIndex(ByVal pIndex As Integer, pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.InsertToIndex(pIndex)
            Else
                InsertToIndex(pIndex)
            End If
        End Sub
        Public Overrides Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            MyBase.MoveCurrentLineToIndex(pIndex)
            _AddressExtension.MoveCurrentLineToIndex(pIndex, True)
        End Sub
        Public Overloads Sub MoveCurrentLineToIndex(ByVal pIndex As Integer, pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.MoveCurrentLineToIndex(pIndex)
            Else
                MoveCurrentLineToIndex(pIndex)
            End If
        End Sub
        Public Overrides Sub RemoveAllLineNum()
            MyBase.RemoveAllLineNum()
            _AddressExtension.RemoveAllLineNum(True)
        End Sub
        Public Overloads Sub RemoveAllLineNum(pFromAddressExtension As Boolean)
            If pFromAddressExtension Then
                MyBase.RemoveAllLineNum()
            Else
                RemoveAllLineNum()
            End If
        End Sub
        ''' <summary>
        ''' After the search, the address cursor is moved to CurrentLine, which is the previous row
        ''' when nothing matched.
        ''' </summary>
        Public Overrides Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByField = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            _AddressExtension.SetCurrentLine(CurrentLine, True)
        End Function
        Public Overloads Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, ByVal pExceptionIfNotFound As Boolean, pFromAddressExtension As Boolean) As Boolean
            If pFromAddressExtension Then
                SetCurrentLineByField = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            Else
                SetCurrentLineByField = SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            End If
        End Function
        ''' <summary>
        ''' Only this section's cursor is moved; the address extension keeps its row.
        ''' </summary>
        Public Overrides Function SetCurrentLineBy2Fields(pField1Name As String, pField1Value As String, pField2Name As String, pField2Value As String, Optional pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineBy2Fields = MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
        End Function
        Public Overloads Function SetCurrentLineBy2Fields(pField1Name As String, pField1Value As String, pField2Name As String, pField2Value As String, pExceptionIfNotFound As Boolean, pFromAddressExtension As Boolean) As Boolean
            If pFromAddressExtension Then
                SetCurrentLineBy2Fields = MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            Else
                SetCurrentLineBy2Fields = SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Mirror of clsTaxExtension for AddressExtension, also typed from QUT12. Without a tax
    ''' extension passed in, it uses the document's, creating it when missing.
    ''' </summary>
    Public Class clsAddressExtension
        Inherits clsObjectWithRows

        Private _TaxExtension As clsTaxExtension = Nothing
        Private _htCorresp As Hashtable = Nothing

        Public Sub New(pDoc As clsDocument, Optional pTaxExtension As clsTaxExtension = Nothing)
            MyBase.New(pDoc, "/BOM/BO/AddressExtension", "QUT12", GetType(IAddressExtension))
            If pTaxExtension Is Nothing Then
                If pDoc.TaxExtension Is Nothing Then pDoc.TaxExtension = New clsTaxExtension(pDoc)
                _TaxExtension = pDoc.TaxExtension
            Else
                _TaxExtension = pTaxExtension
            End If
            _htCorresp = pDoc.htCorrespAdrTax
        End Sub

        ''' <summary>
        ''' Stores the value, then copies it to the mapped tax field when that field holds something
        ''' different. For "ShipToStreet" the copy goes to "StreetS", and the tax side stops because
        ''' the values now match.
        ''' </summary>
        Public Overrides Sub SetProp(pProperty As String, pVal As String, Optional pTranslateEnum As Boolean = True, Optional pReformatDate As Boolean = True)
            MyBase.SetProp(pProperty, pVal, pTranslateEnum, pReformatDate)
            If _htCorresp.ContainsKey(pProperty) Then
                Dim TaxProperty As String = _htCorresp(pProperty)
                If _TaxExtension.GetProp(TaxProperty) <> GetProp(pProperty) Then
                    _TaxExtension.SetProp(_htCorresp(pProperty), pVal, pTranslateEnum, pReformatDate)
                End If
            End If
        End Sub

        Public Overrides Sub Add()
            MyBase.Add()
            _TaxExtension.Add(True)
        End Sub
        Public Overloads Sub Add(ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.Add()
            Else
                Add()
            End If
        End Sub
        Public Overrides Sub Delete()
            MyBase.Delete()
            _TaxExtension.Delete(True)
        End Sub
        Public Overloads Sub Delete(ByVal pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.Delete()
            Else
                Delete()
            End If
        End Sub
        Public Overrides Sub SetCurrentLine(ByVal pIndex As Integer)
            MyBase.SetCurrentLine(pIndex)
            _TaxExtension.SetCurrentLine(pIndex, True)
        End Sub
        Public Overloads Sub SetCurrentLine(ByVal pIndex As Integer, pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.SetCurrentLine(pIndex)
            Else
                SetCurrentLine(pIndex)
            End If
        End Sub
        Public Overrides Sub InsertToIndex(ByVal pIndex As Integer)
            MyBase.InsertToIndex(pIndex)
            _TaxExtension.InsertToIndex(pIndex, True)
        End Sub
        Public Overloads Sub InsertToIndex(ByVal pIndex As Integer, pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.InsertToIndex(pIndex)
            Else
                InsertToIndex(pIndex)
            End If
        End Sub
        Public Overrides Sub MoveCurrentLineToIndex(ByVal pIndex As Integer)
            MyBase.MoveCurrentLineToIndex(pIndex)
            _TaxExtension.MoveCurrentLineToIndex(pIndex, True)
        End Sub
        Public Overloads Sub MoveCurrentLineToIndex(ByVal pIndex As Integer, pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.MoveCurrentLineToIndex(pIndex)
            Else
                MoveCurrentLineToIndex(pIndex)
            End If
        End Sub
        Public Overrides Sub RemoveAllLineNum()
            MyBase.RemoveAllLineNum()
            _TaxExtension.RemoveAllLineNum(True)
        End Sub
        Public Overloads Sub RemoveAllLineNum(pFromTaxExtension As Boolean)
            If pFromTaxExtension Then
                MyBase.RemoveAllLineNum()
            Else
                RemoveAllLineNum()
            End If
        End Sub
        Public Overrides Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, Optional ByVal pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineByField = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            _TaxExtension.SetCurrentLine(CurrentLine, True)
        End Function
        Public Overloads Function SetCurrentLineByField(ByVal pFieldName As String, ByVal pFieldValue As String, ByVal pExceptionIfNotFound As Boolean, pFromTaxExtension As Boolean) As Boolean
            If pFromTaxExtension Then
                SetCurrentLineByField = MyBase.SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            Else
                SetCurrentLineByField = SetCurrentLineByField(pFieldName, pFieldValue, pExceptionIfNotFound)
            End If
        End Function
        Public Overrides Function SetCurrentLineBy2Fields(pField1Name As String, pField1Value As String, pField2Name As String, pField2Value As String, Optional pExceptionIfNotFound As Boolean = False) As Boolean
            SetCurrentLineBy2Fields = MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
        End Function
        Public Overloads Function SetCurrentLineBy2Fields(pField1Name As String, pField1Value As String, pField2Name As String, pField2Value As String, pExceptionIfNotFound As Boolean, pFromTaxExtension As Boolean) As Boolean
            If pFromTaxExtension Then
                SetCurrentLineBy2Fields = MyBase.SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            Else
                SetCurrentLineBy2Fields = SetCurrentLineBy2Fields(pField1Name, pField1Value, pField2Name, pField2Value, pExceptionIfNotFound)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Single BatchNumbers section holding the batch rows of every line, each tagged with
    ''' BaseLineNumber by clsLineBatchNumbers; user-field types are read from OBTN.
    ''' </summary>
    Public Class clsGlobalBatchNumbers
        Inherits clsObjectWithRows

        Public Sub New(pDoc As clsDocument)
            MyBase.New(pDoc, "/BOM/BO/BatchNumbers", "OBTN", GetType(IBatchNumbers))
        End Sub

    End Class

#End Region
End Class
