' Gathers shared DI API helpers: copying user fields between business objects, dumping a query
' result to a delimited file, translating between DI object and property names and database table
' and field names through a mapping loaded on first use, setting a property or user field by name,
' and adding or updating documents with a check after saving. Each name or table lookup calls
' InitDIMAP first, so the mapping file is read once and the shared DIMAP instance is reused.
' Document saves go through AddOrUpdate, which clones the document from its XML before saving and
' wraps the save in a transaction that it starts only when none is open. It then reloads the saved
' document and writes back line values that the save altered.
Imports SAPbobsCOM
Imports System.Runtime.InteropServices
Imports IXVINOR_ClassLib
Imports System.Text
Partial Public Class SBOTools

    Partial Public Class DI

        ''' <summary>
        ''' Copies values from source to destination, looking up each destination field by the
        ''' source field's name, so the destination must expose user fields with the same names.
        ''' </summary>
        Public Shared Sub UserFieldsCopy(ByRef pSrcObject As Object, ByRef pDstObject As Object, Optional ByVal pOnlyFieldWithDefaultValue As Boolean = True)
            Dim rSrcFields As SAPbobsCOM.Fields, rDstFields As SAPbobsCOM.Fields
            rSrcFields = pSrcObject.UserFields.Fields
            rDstFields = pDstObject.UserFields.Fields
            For i = 0 To rSrcFields.Count - 1
                ' With pOnlyFieldWithDefaultValue left True, only fields whose DefaultValue text
                ' is not empty are copied, while False copies every field. In both cases a source
                ' field whose IsNull is tYES is skipped, so the destination keeps its own value.
                If (IXVINOR_ClassLib.Objets.GetStr(rSrcFields.Item(i).DefaultValue, False) <> "" OrElse Not pOnlyFieldWithDefaultValue) AndAlso rSrcFields.Item(i).IsNull = SAPbobsCOM.BoYesNoEnum.tNO Then
                    rDstFields.Item(rSrcFields.Item(i).Name).Value = rSrcFields.Item(i).Value
                End If
            Next

        End Sub


        ''' <summary>
        ''' Runs the query, converts the recordset to a DataTable, then writes that table to
        ''' pFileName, passing the separator, header flag, encoding and append mode straight through
        ''' to WriteDataTableInFile.
        ''' </summary>
        Public Shared Sub ReqToCSVfile(ByVal pReqSQL As String, ByVal pFileName As String, Optional ByVal pAppend As Boolean = False, Optional ByVal pSeparator As String = ";", Optional ByVal pEncoding As Encoding = Nothing, Optional ByVal pIncludeFieldName As Boolean = False)
            Dim rsQueryRPT As SAPbobsCOM.Recordset
            rsQueryRPT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim rDt As DataTable
            Try
                rsQueryRPT.DoQuery(pReqSQL)
                rDt = SBOTools.RecordsetToDatatable(rsQueryRPT)
            Finally
                ' Releases the recordset before writing, so the file is produced from the
                ' DataTable alone. If the query fails, the exception propagates after this release
                ' and no file is written.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rsQueryRPT)
            End Try
            IXVINOR_ClassLib.Objets.WriteDataTableInFile(rDt, pFileName, pSeparator, pIncludeFieldName, pEncoding, pAppend)
        End Sub

        ''' <summary>
        ''' Creates the shared DIMAP from DIMAP.o1dimap in the application folder only when it is
        ''' not yet set. Every lookup below calls this first, so callers need no separate
        ''' initialisation step.
        ''' </summary>
        Public Shared Sub InitDIMAP()
            If DIMAP Is Nothing Then DIMAP = New DIPropertyDBFieldNameMapping(Objets.AppPath(True) & "DIMAP.o1dimap")
        End Sub

        ''' <summary>
        ''' Declared without a return type, so the table name comes back typed as Object.
        ''' </summary>
        Public Shared Function GetTableName(ByVal pDIObjectName As String)
            InitDIMAP()
            Return DIMAP.GetTableName(pDIObjectName)
        End Function

        Public Shared Function GetTableNameFromObjectID(ByVal pObjectID As Integer) As String
            InitDIMAP()
            Return DIMAP.GetTableNameFromObjectID(pObjectID)
        End Function

        ''' <summary>
        ''' Reverse of GetTableName, also returned as Object because no return type is declared.
        ''' </summary>
        Public Shared Function GetDIObjectName(ByVal pTableName As String)
            InitDIMAP()
            Return DIMAP.GetDIObjectName(pTableName)
        End Function

        ''' <summary>
        ''' Resolves a DI object and property to its database field, and GetDIPropertyName below
        ''' does the reverse from a table and field.
        ''' </summary>
        Public Shared Function GetDBFieldName(ByVal pDIObjectName As String, ByVal pDIPropertyName As String) As String
            InitDIMAP()
            Return DIMAP.GetDBFieldName(pDIObjectName, pDIPropertyName)
        End Function

        Public Shared Function GetDIPropertyName(ByVal pTableName As String, ByVal pFieldName As String) As String
            InitDIMAP()
            Return DIMAP.GetDIPropertyName(pTableName, pFieldName)
        End Function


        ''' <summary>
        ''' Sets one property or user field, named as text, and returns True when the value differed
        ''' and was written or False when it was already equal (typed Object but holding that
        ''' Boolean). Names starting with U_ go to UserFields, and other names are found by
        ''' reflection. The SBObob bridge converts enum names and valid values, and its manager is
        ''' disposed in the Finally whether or not an exception escapes.
        ''' </summary>
        Public Shared Function SetValueThroughReflector(ByRef pObject As Object, ByVal pfieldName As String, ByVal pFieldValue As Object, ByVal pTypeObjSBO As String) As Object
            Dim rIsModified As Boolean
            Dim rBusinessObjectMgr As DI.BusinessObjectManager = New DI.BusinessObjectManager(Nothing)
            Dim rSBObob As SAPbobsCOM.SBObob
            Dim rObjType As System.Type, rProperty As System.Reflection.PropertyInfo
            Dim rCurrentFieldValue As Object
            Dim rPropertyType As System.Type
            Dim rEx As Exception
            Try
                rSBObob = rBusinessObjectMgr.GetBusinessObject(BoObjectTypes.BoBridge)
                ' Loads the interop class case-insensitively and takes its I-prefixed interface,
                ' where the properties are declared. For example, "Documents" resolves
                ' SAPbobsCOM.Documents and then IDocuments.
                rObjType = System.Type.GetType("SAPbobsCOM." & pTypeObjSBO & ",Interop.SAPbobsCOM", False, True).GetInterface("I" & pTypeObjSBO)
                rIsModified = False
                If Not pfieldName.StartsWith("U_") Then
                    Try
                        rProperty = rObjType.GetProperty(pfieldName)
                    Catch ex As Exception
                        rEx = ex
                        Throw New Exception("Propriété " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)
                    End Try
                    If rProperty Is Nothing Then Throw New Exception("Propriété " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)
                    If Not rProperty.CanWrite Then Throw New Exception("Propriété " & pfieldName & " non modifiable")

                    ' Starts as an empty string so that a property that cannot be read is still
                    ' compared and written below.
                    rCurrentFieldValue = ""
                    If rProperty.CanRead Then rCurrentFieldValue = rProperty.GetValue(pObject, Nothing)

                    rPropertyType = rProperty.PropertyType
                    ' Enum-typed properties accept either a member name or a valid value code as
                    ' text.
                    If rProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") OrElse rProperty.PropertyType.ToString.EndsWith("Enum") Then
                        Try
                            ' A case-insensitive match on a member name jumps to lbDoEnumConv.
                            ' Otherwise control jumps straight to lbNotConvenumBo, and the text is
                            ' treated as a valid value.
                            For i As Integer = 0 To System.Enum.GetNames(rPropertyType).Length - 1
                                If System.Enum.GetNames(rPropertyType)(i).ToUpper = pFieldValue.ToUpper Then GoTo lbDoEnumConv
                            Next

                            GoTo lbNotConvenumBo
lbDoEnumConv:
                            Dim rValueCode As Integer
                            ' Turns the name into its integer code and then into the valid value
                            ' text. Execution falls past the Catch into lbNotConvenumBo, which
                            ' converts that text back into the enum value, so a name and a valid
                            ' value end in the same result. Any failure here is swallowed, and the
                            ' final conversion still runs.
                            rValueCode = System.Enum.Parse(rPropertyType, pFieldValue, True)
                            pFieldValue = rSBObob.ConvertEnumValueToValidValue(rPropertyType.ToString.Replace("SAPbobsCOM.", ""), rValueCode)

                        Catch

                        End Try

lbNotConvenumBo:
                        ' The text is uppercased and trimmed before conversion.
                        pFieldValue = rSBObob.ConvertValidValueToEnumValue(rPropertyType.ToString.Replace("SAPbobsCOM.", ""), pFieldValue.ToUpper.Trim)
                    End If


                    ' Numeric text becomes Double for the floating and decimal types and Integer
                    ' for each integer size, so the comparison and SetValue receive a number
                    ' rather than a string.
                    Select Case rPropertyType.ToString
                        Case "System.Decimal", "System.Single", "System.Double"
                            pFieldValue = CType(pFieldValue, Double)
                        Case "System.Int32", "System.Int16", "System.Int64"
                            pFieldValue = CType(pFieldValue, Integer)
                    End Select

                    ' The comparison is late-bound on Object. Only a differing value is written
                    ' and logged, which lets the caller tell from the result whether the object
                    ' needs saving.
                    If rCurrentFieldValue <> pFieldValue Then
                        rIsModified = True
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & "=" & pFieldValue.ToString, 6)
                        rProperty.SetValue(pObject, pFieldValue, Nothing)
                    Else
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & " inchangé", 6)
                    End If

                Else

                    Dim rProperty2 As SAPbobsCOM.Field
                    Try
                        ' A lookup failure is rethrown as a message naming the user field and the
                        ' object type.
                        rProperty2 = pObject.UserFields.Fields.Item(pfieldName)
                    Catch ex As Exception
                        Throw New Exception("ZU " & pfieldName & " introuvable dans l'objet de type " & pTypeObjSBO)

                    End Try

                    Dim CurValue As Object = rProperty2.Value
                    ' Only float user fields get a numeric conversion, and other types receive the
                    ' value as passed.
                    If rProperty2.Type = SAPbobsCOM.BoFieldTypes.db_Float Then
                        pFieldValue = CType(pFieldValue, Double)
                    End If

                    If CurValue <> pFieldValue Then
                        rIsModified = True

                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & "=" & pFieldValue.ToString, 6)
                        rProperty2.Value = pFieldValue
                    Else
                        AddLog("SetValueThroughReflector : " & pTypeObjSBO & "." & pfieldName & " inchangé", 6)
                    End If

                End If
            Finally
                If rBusinessObjectMgr IsNot Nothing Then
                    rBusinessObjectMgr.Dispose()
                End If
            End Try
            Return rIsModified
        End Function

        Partial Public Class Documents
#Region "Table Mapping Object Types"
            ''' <summary>
            ''' Shared lookup from a DI object type code to a three-letter document code, filled on
            ''' the first read of ObjTypeTable.
            ''' </summary>
            Private Shared _ObjTypeTable As New Generic.Dictionary(Of Integer, String)
            Private Shared ReadOnly Property ObjTypeTable As Generic.Dictionary(Of Integer, String)
                Get
                    ' An empty dictionary triggers the fill, so the entries are added on first use
                    ' and reused afterwards.
                    If _ObjTypeTable.Count = 0 Then
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oQuotations, "QUT")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oOrders, "RDR")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oDeliveryNotes, "DLN")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oInvoices, "INV")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oReturns, "RDN")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oCreditNotes, "RIN")

                        _ObjTypeTable.Add(540000006, "PQT")

                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oPurchaseOrders, "POR")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oPurchaseDeliveryNotes, "PDN")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oPurchaseInvoices, "PCH")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oPurchaseReturns, "RPD")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oPurchaseCreditNotes, "RPC")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oInventoryGenExit, "IGE")
                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oInventoryGenEntry, "IGN")

                        _ObjTypeTable.Add(SAPbobsCOM.BoObjectTypes.oDrafts, "DRF")

                    End If
                    Return _ObjTypeTable
                End Get
            End Property

            ''' <summary>
            ''' Uses the dictionary indexer, so a type with no entry raises KeyNotFoundException.
            ''' For example, oOrders gives "RDR".
            ''' </summary>
            Public Shared Function ObjectTypeToTableName(ByVal pObjType As SAPbobsCOM.BoObjectTypes) As String
                Dim rTableName As String
                rTableName = ObjTypeTable(pObjType)
                Return rTableName
            End Function

            ''' <summary>
            ''' Reverse lookup by linear scan that returns the first type whose code equals
            ''' pTableName, so "PCH" gives oPurchaseInvoices and an unknown code gives -1. The
            ''' parameter is untyped, so the comparison is late-bound.
            ''' </summary>
            Public Shared Function TableNameToObjType(ByVal pTableName) As SAPbobsCOM.BoObjectTypes
                Dim rObjType As Integer = -1
                For Each rObjTypeSBO As Integer In ObjTypeTable.Keys
                    If ObjTypeTable(rObjTypeSBO) = pTableName Then
                        rObjType = rObjTypeSBO
                        Exit For
                    End If
                Next
                Return rObjType
            End Function

#End Region

            ''' <summary>
            ''' Both wrappers return 0 on success or the nonzero DI error code passed back by
            ''' AddOrUpdate.
            ''' </summary>
            Public Shared Function Add(ByVal pDoc As SAPbobsCOM.Documents, Optional ByVal pDoNotUpdateSalesTree As Boolean = False) As Integer
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Add, pDoNotUpdateSalesTree)
            End Function
            Public Shared Function Update(ByVal pDoc As SAPbobsCOM.Documents, Optional ByVal pDoNotUpdateSalesTree As Boolean = False) As Integer
                Return AddOrUpdate(pDoc, enumAddOrUpdateMethode.Update, pDoNotUpdateSalesTree)
            End Function

            ''' <summary>
            ''' Saves pDoc, reloads it and writes back line values the save changed, all inside one
            ''' transaction. Returns 0 or the failing DI code. On an exception it rolls back,
            ''' restores XMLAsString and rethrows.
            ''' </summary>
            Private Shared Function AddOrUpdate(ByVal pDoc As SAPbobsCOM.Documents, ByVal pAddOrUpdate As enumAddOrUpdateMethode, Optional ByVal pDoNotUpdateSalesTree As Boolean = False) As Integer
                Dim rRetSB1rr As Integer, rret As Integer
                Dim rDocEntry As Integer
                Dim rLaunchedTransaction As Boolean = False
                Dim rDocSrc As SAPbobsCOM.Documents = Nothing, rDocDst As SAPbobsCOM.Documents = Nothing
                Dim rXMLTemp As String = System.Environment.GetEnvironmentVariable("TEMP") & "\" & My.Application.Info.AssemblyName & "_doctmp.xml"
                Dim rXMLAsString As Boolean = SBOcomp.XMLAsString

                Try
                    If My.Computer.FileSystem.FileExists(rXMLTemp) Then My.Computer.FileSystem.DeleteFile(rXMLTemp)
                    SBOTools.SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
                    SBOcomp.XMLAsString = True
                    ' Two independent copies are built from pDoc's XML before saving: rDocSrc
                    ' keeps the submitted values, and rDocDst is later reloaded from the database
                    ' for comparison. XMLAsString is switched on only for these calls and set back
                    ' right after.
                    rDocSrc = SBOcomp.GetBusinessObjectFromXML(Objets.StrCleanInnerXMLForDIAPI(pDoc.GetAsXML), 0)
                    rDocDst = SBOcomp.GetBusinessObjectFromXML(Objets.StrCleanInnerXMLForDIAPI(pDoc.GetAsXML), 0)
                    SBOcomp.XMLAsString = rXMLAsString

                    ' rLaunchedTransaction records whether this method opened the transaction, so
                    ' the commit and the rollbacks on returned errors apply only to a transaction
                    ' it owns.
                    If Not SBOcomp.InTransaction Then
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Start Transaction", 5)
                        SBOcomp.StartTransaction()
                        rLaunchedTransaction = True
                    Else
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Already in transaction", 5)
                    End If

                    If pAddOrUpdate = enumAddOrUpdateMethode.Add Then
                        rRetSB1rr = pDoc.Add()
                        If rRetSB1rr = 0 Then
                            ' The new key is read only when Add returned 0, and rDocEntry stays 0
                            ' otherwise.
                            rDocEntry = SBOcomp.GetNewObjectKey()
                        End If
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Add : ret=" & rRetSB1rr.ToString & ", DocEntry=" & rDocEntry.ToString, 5)
                    Else
                        ' For an update, the key is taken from the document before it is saved.
                        rDocEntry = pDoc.DocEntry
                        rRetSB1rr = pDoc.Update()
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Update : ret=" & rRetSB1rr.ToString, 5)
                    End If
                    ' A failed save rolls back the transaction this method opened, releases both
                    ' clones and returns the DI code unchanged.
                    If rRetSB1rr <> 0 Then
                        If rLaunchedTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        If rDocSrc IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocSrc)
                        If rDocDst IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocDst)
                        AddOrUpdate = rRetSB1rr
                        Exit Function
                    End If


                    'Vérifie que le document de destination est cohérent avec le document source
                    rDocDst.GetByKey(rDocEntry)
                    Dim rIsCorrectedDoc As Boolean = False
                    ' A different line count means lines cannot be paired by index, so the repair
                    ' is left to CorrigeDocFromSource.
                    If rDocDst.Lines.Count <> rDocSrc.Lines.Count Then
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : CorrigeDocFromSource", 5)
                        rIsCorrectedDoc = SBOTools.DI.Documents.CorrigeDocFromSource(rDocSrc, rDocDst, pDoNotUpdateSalesTree)

                    Else
                        AddLog(My.Application.Info.ProductName & " : AddOrUpdate : Not CorrigeDocFromSource", 5)
                        ' Pairs lines by index. For each of the five values, a nonzero submitted
                        ' value that differs from the saved one is written back and the document
                        ' is flagged, while a submitted zero is never restored. For example,
                        ' UnitPrice 12.5 saved as 11.9 sets the line back to 12.5.
                        For i As Integer = 0 To rDocSrc.Lines.Count - 1
                            With rDocSrc.Lines
                                .SetCurrentLine(i)
                                Dim rUnitPrice As Double = .UnitPrice
                                Dim rLineTotal As Double = .LineTotal
                                Dim rPrice As Double = .Price
                                Dim rDiscountPercent As Double = .DiscountPercent
                                Dim rWeight1 As Double = .Weight1

                                With rDocDst.Lines
                                    .SetCurrentLine(i)

                                    If rUnitPrice <> 0 AndAlso rUnitPrice <> .UnitPrice Then
                                        rIsCorrectedDoc = True
                                        .UnitPrice = rUnitPrice
                                    End If

                                    If rLineTotal <> 0 AndAlso rLineTotal <> .LineTotal Then
                                        rIsCorrectedDoc = True
                                        .LineTotal = rLineTotal
                                    End If

                                    If rPrice <> 0 AndAlso rPrice <> .Price Then
                                        rIsCorrectedDoc = True
                                        .Price = rPrice
                                    End If

                                    If rDiscountPercent <> 0 AndAlso rDiscountPercent <> .DiscountPercent Then
                                        rIsCorrectedDoc = True
                                        .DiscountPercent = rDiscountPercent
                                    End If

                                    If rWeight1 <> 0 AndAlso rWeight1 <> .Weight1 Then
                                        rIsCorrectedDoc = True
                                        .Weight1 = rWeight1
                                    End If

                                End With
                            End With
                        Next
                    End If

                    AddLog(My.Application.Info.ProductName & " : AddOrUpdate : HasBeenCorrected : " & rIsCorrectedDoc.ToString, 5)

                    ' The reloaded document is written a second time only when something was
                    ' corrected.
                    If rIsCorrectedDoc Then
                        rRetSB1rr = rDocDst.Update()
                        If rRetSB1rr <> 0 Then
                            ' When the correction fails, the corrected document is saved to
                            ' errdoc.xml in the temp folder before the rollback and the return of
                            ' the code.
                            rDocDst.SaveXML(My.Computer.FileSystem.SpecialDirectories.Temp & "\errdoc.xml")
                            If rLaunchedTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            If rDocSrc IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocSrc)
                            If rDocDst IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocDst)
                            AddOrUpdate = rRetSB1rr
                            Exit Function
                        End If
                    End If

                    ' Commits only when this method opened the transaction, and otherwise leaves
                    ' the caller's transaction open for the caller to end.
                    If rLaunchedTransaction Then
                        SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)
                    End If
                    If rDocSrc IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocSrc)
                    End If
                    If rDocDst IsNot Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(rDocDst)
                    End If

                    AddOrUpdate = rRetSB1rr
                Catch ex As Exception
                    ' Tests InTransaction rather than rLaunchedTransaction, so an exception rolls
                    ' back any open transaction, including one the caller started, before
                    ' XMLAsString is restored and the exception rethrown.
                    If SBOcomp.InTransaction Then SBOcomp.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    SBOcomp.XMLAsString = rXMLAsString
                    Throw
                End Try

            End Function


        End Class

    End Class
End Class
