Option Explicit On
Option Strict Off

Imports VB = Microsoft.VisualBasic
Imports SAP = SAPbobsCOM
Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools

    ''<summary>Détache les contrats de service liés à une carte équipement client et mémorise les liens</summary>
    ''<param name="pInsID">Numéro de la carte équipement client</param>
    ''<returns>True en cas de réussite. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim mBackup As structBackupLinkCustomerEquipmentCard
        Dim ObjRs As SAP.Recordset = Nothing
        Dim objContract As SAP.ServiceContracts = Nothing

        LastErrorSource = "UnLinkCustomerEquipmentCard"
        Try
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)

            '------------------------------------------------------------------------------------
            '- Déclaration des objets
            ObjRs = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.BoRecordset)
            objContract = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.oServiceContracts)

            mBackup.InsID = pInsID
            mBackup.colContractID = New Collection

            ' pInsID is an Integer, so the concatenated value is always numeric.
            ObjRs.DoQuery("SELECT ""ContractID"" FROM ""CTR1"" WHERE ""InsID""=" & pInsID.ToString)
            While Not ObjRs.EoF
                ' A contract that cannot be loaded is neither remembered nor unlinked. The loop
                ' goes on, and the function can still return True with LastErrorNum left at -1.
                If Not objContract.GetByKey(ObjRs.Fields.Item(0).Value) Then
                    LastErrorNum = -1
                    LastErrorString = "Contrat N°" & ObjRs.Fields.Item(0).Value.ToString & " introuvable ou inaccessible"
                Else
                    ' Keyed by contract number, so a contract listed twice for this card raises an
                    ' exception on Add and ends in the Catch.
                    mBackup.colContractID.Add(ObjRs.Fields.Item(0).Value, ObjRs.Fields.Item(0).Value.ToString)
                    ' On failure, the contracts unlinked earlier in this loop are recorded for
                    ' relinking before returning.
                    If Not UnLinkServiceContract(ObjRs.Fields.Item(0).Value) Then
                        mBackup.colContractID.Remove(ObjRs.Fields.Item(0).Value.ToString)
                        If mBackup.colContractID.Count > 0 Then colBackupLinkCustomerEquipmentCard.Add(mBackup, pInsID.ToString)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(objContract)
                        Return False
                    End If
                End If
                ObjRs.MoveNext()
            End While

            ' Stored here once every contract is unlinked. If an entry already exists for this
            ' card, the exception is raised here, after the unlinking is done.
            colBackupLinkCustomerEquipmentCard.Add(mBackup, pInsID.ToString)
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
            ' Released explicitly so the DI API objects do not wait for garbage collection.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objContract)
            Return True

        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            AddLog("SBOTools:UnLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & ex.Message, 0)
            ' Either object may still be Nothing if the exception came before it was created.
            If ObjRs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            If objContract IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objContract)
            Return False
        End Try
    End Function

    ''<summary>Rattache les contrats de service mémorisés par UnLinkCustomerEquipmentCard</summary>
    ''<param name="pInsID">Numéro de la carte équipement client</param>
    ''<returns>True si tous les contrats ont été rattachés. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Integer) As Boolean
        Dim mBackup As structBackupLinkCustomerEquipmentCard
        Dim i As Integer
        Dim mOk As Boolean = True

        Try
            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ")", 5)

            ' Walks backwards because Remove(i) shifts every later entry down by one; starting
            ' from the end keeps the indexes still to visit valid. Collection indexes start at 1.
            For i = colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
                mBackup = colBackupLinkCustomerEquipmentCard(i)
                If mBackup.InsID = pInsID Then
                    For Each mContractID As Integer In mBackup.colContractID
                        If Not ReLinkServiceContract(mContractID) Then
                            SetStatusBarMessage("IXVINOR_SBOTools : " & LastErrorSource & " : " & LastErrorString, CType(20, SAPbouiCOM.BoMessageTime), True)
                            mOk = False
                        End If
                    Next
                    ' The entry is removed even when a contract failed to relink, so that contract
                    ' cannot be retried through this function.
                    colBackupLinkCustomerEquipmentCard.Remove(i)
                End If
            Next

            ' When no entry matches pInsID, nothing is relinked and True is returned.
            If mOk Then
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") Ok", 5)
                Return True
            Else
                AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") : au moins un contrat n'a pas pu être relinké", 5)
                Return False
            End If

        Catch ex As Exception
            LastErrorNum = Err.Number
            LastErrorString = ex.Message
            LastErrorSource = ex.StackTrace
            AddLog("SBOTools:ReLinkCustomerEquipmentCard(" & pInsID.ToString & ") FAILED : " & LastErrorString, 0)
            Return False
        End Try
    End Function

    ''<summary>Duplique un devis par recopie complète et met à jour le client</summary>
    ''<param name="pDocEntry">Numéro interne du devis à modifier</param>
    ''<param name="pNewCardCode">nouveau code client</param>
    ''<param name="pShipTo">nouvelle adresse de livraison (ou <N/A> pour ne pas modifier l'adresse. Une chaine vide supprime l'adresse de livraison)</param>
    ''<returns>DocEntry du nouveau devis. Chaine vide en cas d'échec. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    ''<remarks>Si le client et la souche sont inchangés et qu'un nouveau devis n'est pas forcé, le devis existant est mis à jour au lieu d'être dupliqué</remarks>
    Public Shared Function QuotationSuperUpdate_ByDocEntry(ByVal pDocEntry As String _
                                                           , ByVal pNewCardCode As String _
                                                           , ByVal pKeepSalesPerson As Boolean _
                                                           , ByVal pKeepPaymentMethod As Boolean _
                                                           , Optional ByVal pShipTo As String = "<N/A>" _
                                                           , Optional ByVal pUDFname As String = "" _
                                                           , Optional ByVal pUDFvalue As String = "" _
                                                           , Optional ByVal pNewSouche As Integer = -1 _
                                                           , Optional ByVal pInitDate As Boolean = False _
                                                           , Optional ByVal pForceNouveauDevis As Boolean = False _
                                                           , Optional ByVal pUDF2name As String = "" _
                                                           , Optional ByVal pUDF2value As String = "") As String


        Dim objQuote As SAP.Documents
        Dim objNewQuote As SAP.Documents
        Dim objQuoteNodeXML As New Xml.XmlDocument

        ' Set first so every failure below reports the call arguments. The second custom field and
        ' the keep flags are not included.
        LastErrorSource = "QuotationSuperUpdate_ByDocEntry(" & pDocEntry & "," & pNewCardCode & "," & pShipTo & "," & pUDFname & "," & pUDFvalue & "," & pNewSouche.ToString & ")"

        '------------------------------------------------------------------------------------
        '- Déclaration des objets
        objQuote = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.oQuotations)
        objNewQuote = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.oQuotations)

        '------------------------------------------------------------------------------------
        '- objQuote est positionné sur l'offre à clôturer
        If objQuote.GetByKey(pDocEntry) = False Then 'Traite l'échec de chargement
            ' A load failure reports LastErrorNum 0, while other failures use -1 or the DI API
            ' code. Callers must test the empty return, not the number.
            LastErrorNum = 0
            LastErrorString = "Devis " & pDocEntry & " inaccessible."
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)
            Return ""
        End If

        ' Decides which header fields are dropped below. The sales-person and payment-method flags
        ' only matter when this is False.
        Dim mMemeClient As Boolean = (objQuote.CardCode = pNewCardCode)

        '------------------------------------------------------------------------------------
        '- Test de la possibilité de conserver le devis sans duplication
        If Not pForceNouveauDevis Then
            If mMemeClient Then
                If pNewSouche = -1 OrElse pNewSouche = objQuote.Series Then
                    ' These dates, the ship-to and the custom fields are saved by one Update,
                    ' which runs only when at least one of them is requested. Otherwise the
                    ' existing DocEntry is returned as it was.
                    If pInitDate Then
                        objQuote.DocDate = VB.Now
                        objQuote.DocDueDate = VB.Now
                        objQuote.TaxDate = VB.Now
                    End If
                    If pShipTo <> "<N/A>" OrElse pInitDate OrElse pUDFname <> "" OrElse pUDF2name <> "" Then
                        If pShipTo <> "<N/A>" Then objQuote.ShipToCode = pShipTo
                        If pUDFname <> "" Then objQuote.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
                        If pUDF2name <> "" Then objQuote.UserFields.Fields.Item(pUDF2name).Value = pUDF2value
                        If objQuote.Update <> 0 Then
                            SBOTools.SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)
                            Return ""
                        End If
                    End If

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)

                    ' Returning the unchanged DocEntry is how the caller sees that no copy was
                    ' made.
                    Return pDocEntry

                End If
            End If
        End If

        '------------------------------------------------------------------------------------
        '- Recopie de l'ancien document dans le nouveau
        SBOTools.SBOcomp.XmlExportType = SAP.BoXmlExportTypes.xet_ExportImportMode
        ' The export mode and string output are settings on the shared company object. They are
        ' set before GetAsXML and again before ReadXml so the XML is produced and read in the same
        ' format.
        SBOTools.SBOcomp.XMLAsString = True
        objQuoteNodeXML.InnerXml = StrCleanInnerXML(objQuote.GetAsXML, False)

        XMLRemoveReadOnly(objQuoteNodeXML, "Documents", "/BOM/BO", Nothing)

        '------------------------------------------------------------------------------------
        '- Modifie la donnée SAP Business one pour insérer du DocumentSubtype vide alors qu'il avait initialement la valeur dtQuotation
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//DocumentSubType"))
        ' Like the DocumentSubType removal just above, this removal and the next are not guarded.
        ' If the export lacks one of these elements, RemoveChild receives Nothing and throws. With
        ' no Try, the exception leaves this function.
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//WareHouseUpdateType"))
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//NumberOfInstallments"))
        ' The path starts with //, so it searches the whole document from the root, not just this
        ' row. It finds the header Series only because the header row comes before the line rows
        ' in document order. The same holds for every "//row" and "//" lookup in this function.
        If pNewSouche <> -1 Then objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString

        If Not mMemeClient Then
            '- La condition paiement est reprise SANS VERIFIER que c'est acceptable pour le nouveau client !!!
            objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//CardCode").InnerText = pNewCardCode
            If objQuoteNodeXML.SelectSingleNode("//CardName") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//CardName"))
            If objQuoteNodeXML.SelectSingleNode("//Address") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//Address"))
            If objQuoteNodeXML.SelectSingleNode("//Address2") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//Address2"))
            If objQuoteNodeXML.SelectSingleNode("//PayToCode") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//PayToCode"))
            If objQuoteNodeXML.SelectSingleNode("//ContactPersonCode") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//ContactPersonCode"))
            If Not pKeepSalesPerson AndAlso objQuoteNodeXML.SelectSingleNode("//SalesPersonCode") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//SalesPersonCode")) 'Sauf exception indiquée, on supprime le commercial pour laisser la valeur par défaut de SBO. Sauf si le changement n'est pas clair
            If Not pKeepPaymentMethod AndAlso objQuoteNodeXML.SelectSingleNode("//PaymentMethod") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//PaymentMethod")) 'Sauf exception indiquée, on supprime le paymentmethod pour laisser la valeur par défaut de SBO. Sauf si le changement n'est pas clair
        End If

        ' With series numbering (HandWritten tNO), DocNum is dropped so the new document takes a
        ' number from its series. With manual numbering, the old DocNum is sent with the copy.
        If objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//DocNum"))

        ' Three cases: "<N/A>" with the same customer keeps the copied codes; "<N/A>" with a new
        ' customer clears the header code and every line code; any other value, empty included, is
        ' written to the header and every line.
        If pShipTo = "<N/A>" Then
            If Not mMemeClient Then
                ' Not guarded: a header without ShipToCode throws here.
                objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//ShipToCode"))
                ' Because the path starts with //, this selects every ShipToCode in the document,
                ' not only those under the first line row. That first Document_Lines row must
                ' still exist: a quotation without lines makes SelectSingleNode return Nothing,
                ' and the call throws.
                For Each UnAttr As Xml.XmlNode In objQuoteNodeXML.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                    UnAttr.InnerText = ""
                Next
            End If
        Else
            objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//ShipToCode").InnerText = pShipTo
            For Each UnAttr As Xml.XmlNode In objQuoteNodeXML.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectNodes("//ShipToCode")
                UnAttr.InnerText = pShipTo
            Next
            ' Only reached when the customer is unchanged, since Address2 is removed above when it
            ' changes. Builds Street, Block, then ZipCode and City joined by a space, with CR LF
            ' between parts and missing parts left empty. For example, Street "S", no Block,
            ' ZipCode "Z" and City "C" give "S", CR LF, CR LF, "Z C".
            If objQuoteNodeXML.SelectSingleNode("//Address2") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("//Address2").InnerText = GetSelect("select isnull(Street,'')+char(13)+char(10)+isnull(Block,'')+char(13)+char(10)+isnull(ZipCode,'')+' '+isnull(city,'')from crd1 where cardcode='" & StrClean(pNewCardCode) & "' and AdresType='S' and Address='" & StrClean(pShipTo) & "'")
        End If
        If objQuoteNodeXML.SelectSingleNode("//TaxExtension") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("/BOM/BO").RemoveChild(objQuoteNodeXML.SelectSingleNode("//TaxExtension"))
        If objQuoteNodeXML.SelectSingleNode("//AddressExtension") IsNot Nothing Then objQuoteNodeXML.SelectSingleNode("/BOM/BO").RemoveChild(objQuoteNodeXML.SelectSingleNode("//AddressExtension"))

        ' These paths have no //, so only the children of this line row are removed. The copied
        ' line numbers and statuses are therefore not sent with the new document.
        For Each xNodLn As Xml.XmlNode In objQuoteNodeXML.SelectNodes("/BOM/BO/Document_Lines/row")
            If xNodLn.SelectSingleNode("LineNum") IsNot Nothing Then xNodLn.RemoveChild(xNodLn.SelectSingleNode("LineNum"))
            If xNodLn.SelectSingleNode("LineStatus") IsNot Nothing Then xNodLn.RemoveChild(xNodLn.SelectSingleNode("LineStatus"))
        Next

        'Creation du document
        SBOTools.SBOcomp.XmlExportType = SAP.BoXmlExportTypes.xet_ExportImportMode
        SBOTools.SBOcomp.XMLAsString = True
        objNewQuote.Browser.ReadXml(StrCleanInnerXMLForDIAPI(objQuoteNodeXML.OuterXml), 0)

        ' Set after ReadXml so they override the values copied from the old quotation; the dates
        ' below work the same way.
        If pUDFname <> "" Then objNewQuote.UserFields.Fields.Item(pUDFname).Value = pUDFvalue
        If pUDF2name <> "" Then objNewQuote.UserFields.Fields.Item(pUDF2name).Value = pUDF2value
        If pInitDate Then
            objNewQuote.DocDate = VB.Now
            objNewQuote.DocDueDate = VB.Now
            objNewQuote.TaxDate = VB.Now
        End If
        If objNewQuote.Add = 0 Then 'Push le nouveau document
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)
            ' GetNewObjectKey gives the DocEntry of the quotation just added, as text.
            Return SBOTools.SBOcomp.GetNewObjectKey
        Else
            SBOTools.SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            ' The XML sent to the DI API is saved in the temp folder for inspection. Each failure
            ' here or in DuplicateClosedQuotations_ByDocEntry overwrites the same file.
            objQuoteNodeXML.Save(My.Computer.FileSystem.SpecialDirectories.Temp & "\dbg_qut_xml.xml")
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)
            Return ""
        End If


    End Function

    ''<summary>Duplique un devis par recopie complète et met à jour le client</summary>
    ''<param name="pDocNum">Numéro affiché du devis à dupliquer</param>
    ''<param name="pNewCardCode">nouveau code client</param>
    ''<param name="pShipTo">nouvelle adresse de livraison (ou <N/A> pour ne pas modifier l'adresse. Une chaine vide supprime l'adresse de livraison)</param>
    ''<returns>DocNum affiché du nouveau devis. Chaine vide en cas d'échec. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    ''<remarks>Si le client et la souche sont inchangés et qu'un nouveau devis n'est pas forcé, le devis existant est mis à jour au lieu d'être dupliqué</remarks>
    Public Shared Function QuotationSuperUpdate_ByDocNum(ByVal pDocNum As Integer _
                                                         , ByVal pNewCardCode As String _
                                                         , ByVal pKeepSalesPerson As Boolean _
                                                         , ByVal pKeepPaymentMethod As Boolean _
                                                         , Optional ByVal pShipTo As String = "<N/A>" _
                                                         , Optional ByVal pUDFname As String = "" _
                                                         , Optional ByVal pUDFvalue As String = "" _
                                                         , Optional ByVal pNewSouche As Integer = -1 _
                                                         , Optional ByVal pInitDate As Boolean = False _
                                                         , Optional ByVal pForceNouveauDevis As Boolean = False _
                                                         , Optional ByVal pUDF2name As String = "" _
                                                         , Optional ByVal pUDF2value As String = "") As String


        Dim mQry As String
        Dim ObjRs As SAP.Recordset
        Dim mstring As String


        LastErrorSource = "QuotationSuperUpdate(pDocNum=" & pDocNum.ToString & ", " & pNewCardCode & ", " & pShipTo & ")"

        '------------------------------------------------------------------------------------
        '- Déclaration des objets
        ObjRs = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.BoRecordset)

        '- Constitue la requete
        mQry = "SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & StrClean(pDocNum)
        ' Only the first matching row is used.
        ObjRs.DoQuery(mQry)

        If ObjRs.EoF Then
            'Traite l'échec de la recherche
            LastErrorString = "Devis N°" & pDocNum & " introuvable."
            LastErrorNum = -1
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If

        ' The keep flags decide whether the sales person and payment method are kept when the
        ' customer changes.
        mstring = QuotationSuperUpdate_ByDocEntry(ObjRs.Fields.Item("DocEntry").Value.ToString() _
                                                  , pNewCardCode _
                                                  , pKeepSalesPerson _
                                                  , pKeepPaymentMethod _
                                                  , pShipTo _
                                                  , pUDFname _
                                                  , pUDFvalue _
                                                  , pNewSouche _
                                                  , pInitDate _
                                                  , pForceNouveauDevis _
                                                  , pUDF2name _
                                                  , pUDF2value)
        If mstring = "" Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If

        ' mstring is a DocEntry, either new or the unchanged one from the update path, so this
        ' yields the DocNum of whichever quotation holds the result.
        ObjRs.DoQuery("SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & mstring)
        If ObjRs.EoF Then
            LastErrorString = "Nouvau devis DocEntry=" & mstring & " introuvable."
            LastErrorNum = -1
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If
        Dim res As String = ObjRs.Fields.Item("DocNum").Value
        System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
        Return res

    End Function

    ''' <summary>
    ''' Copies a quotation into a new one with the same customer, addresses and ship-to codes; the
    ''' source status is not checked. The sales person is always dropped. Returns the new DocEntry,
    ''' or an empty string with LastErrorNum and LastErrorString set.
    ''' </summary>
    Public Shared Function DuplicateClosedQuotations_ByDocEntry(ByVal pDocEntry As String, Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False) As String

        Dim objQuote As SAP.Documents
        Dim objNewQuote As SAP.Documents
        Dim objQuoteNodeXML As New Xml.XmlDocument

        LastErrorSource = "DuplicateClosedQuotations(" & pDocEntry & ", " & pNewSouche.ToString & ")"

        '------------------------------------------------------------------------------------
        '- Déclaration des objets
        objQuote = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.oQuotations)
        objNewQuote = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.oQuotations)

        '------------------------------------------------------------------------------------
        '- objQuote est positionné sur l'offre à clôturer
        If Not objQuote.GetByKey(pDocEntry) Then 'Traite l'échec de chargement
            ' As in QuotationSuperUpdate_ByDocEntry, a load failure sets LastErrorNum to 0;
            ' callers must test the empty return.
            LastErrorNum = 0
            LastErrorString = "Devis " & pDocEntry & " inaccessible."
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)
            Return ""
        End If

        '------------------------------------------------------------------------------------
        '- Recopie de l'ancien document dans le nouveau
        SBOTools.SBOcomp.XmlExportType = SAP.BoXmlExportTypes.xet_ExportImportMode
        SBOTools.SBOcomp.XMLAsString = True
        objQuoteNodeXML.InnerXml = StrCleanInnerXML(objQuote.GetAsXML, False)

        XMLRemoveReadOnly(objQuoteNodeXML, "Documents", "/BOM/BO", Nothing)

        '------------------------------------------------------------------------------------
        '- Modifie la donnée SAP Business one pour insérer du DocumentSubtype vide alors qu'il avait initialement la valeur dtQuotation
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//DocumentSubType"))
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//WareHouseUpdateType"))
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//NumberOfInstallments"))
        If pNewSouche <> -1 Then objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//Series").InnerText = pNewSouche.ToString

        ' Not guarded: a quotation exported without SalesPersonCode throws here.
        objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//SalesPersonCode"))
        If objQuoteNodeXML.SelectSingleNode("//row").SelectSingleNode("//HandWritten").InnerText = "tNO" Then objQuoteNodeXML.SelectSingleNode("//row").RemoveChild(objQuoteNodeXML.SelectSingleNode("//DocNum"))

        For Each xNodLn As Xml.XmlNode In objQuoteNodeXML.SelectNodes("/BOM/BO/Document_Lines/row")
            If xNodLn.SelectSingleNode("LineNum") IsNot Nothing Then xNodLn.RemoveChild(xNodLn.SelectSingleNode("LineNum"))
            If xNodLn.SelectSingleNode("LineStatus") IsNot Nothing Then xNodLn.RemoveChild(xNodLn.SelectSingleNode("LineStatus"))
        Next

        'Creation du document
        SBOTools.SBOcomp.XmlExportType = SAP.BoXmlExportTypes.xet_ExportImportMode
        SBOTools.SBOcomp.XMLAsString = True
        objNewQuote.Browser.ReadXml(StrCleanInnerXMLForDIAPI(objQuoteNodeXML.OuterXml), 0)

        If pInitDate Then
            objNewQuote.DocDate = VB.Now
            objNewQuote.DocDueDate = VB.Now
            objNewQuote.TaxDate = VB.Now
        End If
        If objNewQuote.Add = 0 Then 'Push le nouveau document
            ' The result is set through the function name so both branches reach the releases
            ' below.
            DuplicateClosedQuotations_ByDocEntry = SBOTools.SBOcomp.GetNewObjectKey
        Else
            SBOTools.SBOcomp.GetLastError(LastErrorNum, LastErrorString)
            objQuoteNodeXML.Save(My.Computer.FileSystem.SpecialDirectories.Temp & "\dbg_qut_xml.xml")
            DuplicateClosedQuotations_ByDocEntry = ""
        End If

        System.Runtime.InteropServices.Marshal.ReleaseComObject(objQuote)
        System.Runtime.InteropServices.Marshal.ReleaseComObject(objNewQuote)

    End Function

    ''<summary>Duplique un devis par recopie complète</summary>
    ''<param name="pDocNum">Numéro affiché du devis à dupliquer</param>
    ''<param name="pNewSouche">Souche du nouveau devis</param>
    ''<returns>DocNum affiché du nouveau devis. Chaine vide en cas d'échec. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    ''<remarks>Le nouveau devis est créé dans la souche indiquée</remarks>
    Public Shared Function DuplicateClosedQuotations_ByDocNum(ByVal pDocNum As Integer, Optional ByVal pNewSouche As Integer = -1, Optional ByVal pInitDate As Boolean = False) As String
        Dim mQry As String
        Dim ObjRs As SAP.Recordset
        Dim mstring As String


        LastErrorSource = "DuplicateClosedQuotations(pDocNum=" & pDocNum.ToString & ")"

        '------------------------------------------------------------------------------------
        '- Déclaration des objets
        ObjRs = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.BoRecordset)

        '- Constitue la requete
        mQry = "SELECT ""DocEntry"" FROM ""OQUT"" WHERE ""DocNum""=" & StrClean(pDocNum)
        ObjRs.DoQuery(mQry)

        If ObjRs.EoF Then
            'Traite l'échec de la recherche
            LastErrorString = "Devis N°" & pDocNum & " introuvable."
            LastErrorNum = -1
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If

        mstring = DuplicateClosedQuotations_ByDocEntry(ObjRs.Fields.Item("DocEntry").Value.ToString, pNewSouche, pInitDate)
        If mstring = "" Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If

        ObjRs.DoQuery("SELECT ""DocNum"" FROM ""OQUT"" WHERE ""DocEntry""=" & mstring)
        If ObjRs.EoF Then
            LastErrorString = "Nouvau devis DocEntry=" & mstring & " introuvable."
            LastErrorNum = -1
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            Return ""
        End If
        DuplicateClosedQuotations_ByDocNum = ObjRs.Fields.Item("DocNum").Value
        System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
    End Function

    ''<summary>Recale le prochain numéro de contrat de service sur le plus grand numéro existant</summary>
    ''<returns>True en cas de réussite. Information du dernière erreur dans SBOTools.LastErrorNum/String/Source</returns>
    Public Shared Function CorrectServiceContractNextKey() As Boolean
        Dim ObjRs As SAP.Recordset = Nothing

        Try
            ObjRs = SBOTools.SBOcomp.GetBusinessObject(SAP.BoObjectTypes.BoRecordset)
            ' Sets the next key to one past the largest ContractID: with 57 as the largest,
            ' AutoKey becomes 58. With no contracts, MAX gives NULL and AutoKey keeps its value.
            ' Only the row with ObjectCode '190' is touched.
            ObjRs.DoQuery("UPDATE ""ONNM"" SET ""AutoKey""=COALESCE((SELECT MAX(""ContractID"")+1 FROM ""OCTR""), ""AutoKey"") WHERE ""ObjectCode""='190'")
            ' On success, LastErrorNum and LastErrorString keep their previous values.
            CorrectServiceContractNextKey = True
            System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
        Catch ex As Exception
            LastErrorNum = -1
            LastErrorSource = ex.StackTrace
            LastErrorString = "Echec à la correction du prochain numéro de contrat : " & ex.Message
            If ObjRs IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjRs)
            CorrectServiceContractNextKey = False
        End Try
    End Function

End Class
