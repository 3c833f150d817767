' Corrects SAP Business One documents in memory and provides related DI API helpers.
' CorrigeDocFromSource walks the source lines in order and deletes destination lines whose item
' code does not match. It copies readable and writable line properties by reflection, plus every
' user field, then trims leftover destination lines and aligns the special lines' AfterLineNumber.
' It returns whether anything differed and, like ClearLines and RemoveFisrtLines, it never saves
' the document; UpdateAdressesfromBaseDocument is the only routine here that calls Update.
' BusinessObjectManager hands out business objects from one Company and releases them on Dispose,
' and UserMetaDataDefinitionsManager stores user-table definitions as rows of its DataSet.
Imports System.Runtime.InteropServices

Imports IXVINOR_ClassLib

Partial Public Class SBOTools

    Partial Public Class DI

        Partial Public Class Documents

            ''' <summary>
            ''' Procedure qui corrige les document BIS (source) pour qu'ils soient conforme au document cible.
            ''' </summary>
            ''' <param name="pDocSource">Le document source (celui dont les données ne sont pas bonnes).</param>
            ''' <param name="pDocDest">Le document de destination (cible).</param>
            ''' <remarks> Cette procédure est un exemple et est utilisé pour le smod IXVINOR_Sales </remarks>
            Public Shared Function CorrigeDocFromSource(pDocSource As SAPbobsCOM.Documents, ByRef pDocDest As SAPbobsCOM.Documents, Optional pDoNotUpdateSalesTree As Boolean = False) As Boolean
                ' LgS walks every source line, while LgD is the destination position and advances
                ' only on a match or a skipped component line, so the two documents are aligned by
                ' item code rather than by index.
                Dim DocSource As SAPbobsCOM.Document_Lines = pDocSource.Lines
                Dim DocDest As SAPbobsCOM.Document_Lines = pDocDest.Lines

                Dim LgS As Integer = 0
                Dim LgSMax As Integer = DocSource.Count
                Dim LgD As Integer = 0

                Dim HasChanges As Boolean = False

                ' Hard-coded line properties that are never copied, whatever the parameter table
                ' says; it also becomes the exclusion list when the parameter read fails.
                Dim LstUFNotCopiedSource As String = "LineVendor;ReturnCost;EnableReturnCost"

                ' Loaded case-insensitively with throwOnError set, so a missing interop assembly
                ' raises here instead of returning Nothing; the properties copied below come from
                ' its IDocument_Lines interface.
                Dim w_T As Type = Type.GetType("SAPbobsCOM.Document_Lines,Interop.SAPbobsCOM", True, True)
                ' Récupère la liste des champs User à exclure du processus de recopie (normalement TOUS les champs UDF) 
                Dim w_Prps As System.Reflection.PropertyInfo
                Dim m_ColSysDef As String()

                Dim w_FieldName As String
                Dim UFToExclude As System.Collections.ArrayList
                Dim w_isTreesalesMode As Boolean
                Dim w_ArrEx As SAPbobsCOM.IDocument_SpecialLines
                Dim w_ArrEx2 As SAPbobsCOM.IDocument_SpecialLines


                SBOTools.AddLog("CorrigeDoc : DocSource.Lines.Count=" & DocSource.Count.ToString & ", DocDest.Lines.Count=" & DocDest.Count.ToString(), 6)

                m_ColSysDef = New String() {}
                Try
                    ' The column holds semicolon-separated property names; entries are trimmed and
                    ' upper-cased below so the comparison with reflected names ignores case and
                    ' padding.
                    m_ColSysDef = SBOTools.GetSelect("Select ""U_CORRDOC_EXCL"" from ""@IXVINOR_SBOTPARAMS""").Split(";")
                Catch ex As Exception
                    SBOTools.AddLog("Impossible de récupérer les champs à exclure du CorrigeDocFromSource ([@IXVINOR_SBOTPARAMS].U_CorrDoc_Excl). " &
                                    "Exclusion automatique de " & LstUFNotCopiedSource & ". : " & ex.Message, 2)
                    ' On any failure of the query the hard-coded list is used instead.
                    m_ColSysDef = LstUFNotCopiedSource.Split(";")
                End Try
                UFToExclude = New Collections.ArrayList

                For Each w_FieldName In m_ColSysDef
                    UFToExclude.Add(w_FieldName.Trim.ToUpper)
                Next

                ' Tree mode is decided on each sales-tree parent line and carried over to the
                ' component lines that follow it, since component lines leave it unchanged.
                w_isTreesalesMode = False


                For LgS = 0 To LgSMax - 1
                    ' Validations diverses
                    Dim w_Chb As New IXVINOR_ClassLib.clsChrono(True, True)
                    Dim w_chb2 As New IXVINOR_ClassLib.clsChrono(True, True)

                    SBOTools.AddLog("CorrigeDoc : Ligne #" & LgS.ToString & " : DocSource.SetCurrentLine", 6)
                    DocSource.SetCurrentLine(LgS)


                    SBOTools.AddLog("CorrigeDoc : Ligne #" & LgS.ToString & " : DocDest.SetCurrentLine", 6)
                    ' When LgD is past the end the cursor stays where it was, and the search and
                    ' the check below then treat the source line as unmatched.
                    If LgD < DocDest.Count Then
                        DocDest.SetCurrentLine(LgD)
                    End If

                    ' Every destination line before the next one with the same item code
                    ' (case-insensitive) is removed; Delete shifts later lines up, so LgD stays
                    ' put and the cursor is reset on the same index, while component lines are
                    ' stepped over. Example: source A, destination X, Y (component), A: X is
                    ' deleted, Y is skipped (LgD 1), A matches at LgD 1.
                    While DocDest.ItemCode.ToUpper <> DocSource.ItemCode.ToUpper AndAlso LgD < DocDest.Count
                        SBOTools.AddLog("Suppr ligne " & DocDest.LineNum.ToString & " (VisOrder=" & DocDest.VisualOrder.ToString() & ") " &
                                        "ItemCodeSource=" & DocSource.ItemCode & ", ItemCodeDest=" & DocDest.ItemCode &
                                        ", Qte=" & DocDest.Quantity.ToString & ", TreeType=" & DocDest.TreeType.ToString, 6)
                        If DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                            SBOTools.AddLog("Impossible de supprimer une ligne avec un TreeType=iIngredient ; " & _
                                            "on saute la ligne (#" & DocDest.LineNum.ToString & ", ItemCode=" & DocDest.ItemCode & ")", 2)
                            LgD = LgD + 1
                        Else
                            DocDest.Delete()
                        End If
                        If LgD < DocDest.Count Then
                            DocDest.SetCurrentLine(LgD)
                        End If
                        HasChanges = True
                    End While

                    ' Aucune ligne destination correspondante : la ligne source n'est pas recopiée.
                    If LgD >= DocDest.Count Then
                        ' LgD never moves back, so once it reaches the end every later source line
                        ' is skipped as well.
                        Continue For
                    End If

                    ' A sales-tree parent turns tree mode on only when the company setting
                    ' TreePricOn is 'N' and the item's OITT tree is not flagged HideComp='Y'; the
                    ' query runs once per parent line and returns "1" when both hold.
                    If DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree AndAlso SBOTools.GetSelect("Select 1 from oadm where ""TreePricOn""= 'N' and Not exists(Select 1 from OITT where ""HideComp""='Y' and ""Code""= '" & Objets.StrClean(DocDest.ItemCode, False) & "')") = "1" Then
                        w_isTreesalesMode = True
                    ElseIf DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                        ' ne pas modifier le mode treesale/ni
                    Else
                        w_isTreesalesMode = False
                    End If

                    Dim w_SetTime As Double = 0
                    Dim w_GetTime As Double = 0

                    ' With pDoNotUpdateSalesTree set, parent and component lines keep all their
                    ' standard properties; their user fields are still copied below.
                    If pDoNotUpdateSalesTree AndAlso (DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree OrElse DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient) Then
                        ' On ne modifie RIEN si c'est une nomenclature (par ailleurs on ne change jamais le TreeType!)
                    Else
                        If w_T Is Nothing Then Throw New Exception("w_T is nothing !")
                        If w_T.GetInterface("IDocument_Lines") Is Nothing Then Throw New Exception("w_T.GetInterface(""IDocument_Lines"") is nothing !")
                        If w_T.GetInterface("IDocument_Lines").GetProperties Is Nothing Then Throw New Exception("w_T.GetInterface(""IDocument_Lines"").GetProperties is nothing !")

                        ' Each interface property is tested against the rules below, and a failure
                        ' on one property is logged and does not stop the others.
                        For Each w_Prps In w_T.GetInterface("IDocument_Lines").GetProperties

                            w_FieldName = w_Prps.Name

                            If w_FieldName.StartsWith("Base") Then
                                ' On ne change pas les propriétés Datasource (commençant pas Base...)
                                GoTo NextField
                            End If

                            Dim w_EditField As Boolean = True

                            ' A substring test against the whole semicolon string, so a property
                            ' name is excluded when it appears anywhere in it, not only as a
                            ' complete entry.
                            If LstUFNotCopiedSource.ToUpper.Contains(w_FieldName.ToUpper) Then
                                ' Champ à ne pas modifier (noms des champs en dur pour l'instant)
                                w_EditField = False
                            End If

                            ' The UFToExclude list applies in opposite cases: on a parent line
                            ' when tree mode is on, and on a component line when it is off; other
                            ' line types copy these properties.
                            If w_EditField AndAlso DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iSalesTree Then
                                If w_isTreesalesMode AndAlso UFToExclude.Contains(w_FieldName.ToUpper) Then
                                    w_EditField = False
                                End If
                            End If

                            If w_EditField AndAlso DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                                If Not w_isTreesalesMode AndAlso UFToExclude.Contains(w_FieldName.ToUpper) Then
                                    w_EditField = False
                                End If
                            End If


                            If w_EditField AndAlso w_Prps.CanRead AndAlso w_Prps.CanWrite Then
                                ' Only plain .NET types and SAPbobsCOM enums (type names starting
                                ' with SAPbobsCOM.Bo or ending with Enum) are copied; nested
                                ' SAPbobsCOM objects are skipped.
                                If Not w_Prps.PropertyType.ToString().StartsWith("SAPbobsCOM") OrElse w_Prps.PropertyType.ToString().StartsWith("SAPbobsCOM.Bo") OrElse w_Prps.PropertyType.ToString().EndsWith("Enum") Then
                                    Try
                                        Dim w_Chbx As New IXVINOR_ClassLib.clsChrono(True, True)

                                        Dim w_PrpX As Object = w_T.GetInterface("IDocument_Lines").GetProperty(w_Prps.Name)
                                        Dim w_Value As Object = w_PrpX.GetValue(DocSource, Nothing)

                                        w_GetTime += w_Chbx.ValueSeconds

                                        ' Source and destination values are compared as text, and
                                        ' the comparison marks a change even when the assignment
                                        ' below is skipped.
                                        Dim w_ValueStr As String = w_Value
                                        Try
                                            With w_Chbx.ToString
                                                Dim w_ValuePicking As String = w_PrpX.GetValue(DocDest, Nothing)

                                                w_GetTime += w_Chbx.ValueSeconds

                                                HasChanges = HasChanges OrElse w_ValuePicking <> w_ValueStr

                                            End With
                                            Try
                                                ' Nothing, empty and "0" values are never written,
                                                ' so the destination keeps its own value. Example:
                                                ' source Quantity 0 and destination 5 sets
                                                ' HasChanges to True but the destination stays 5.
                                                If w_Value IsNot Nothing AndAlso w_Value.ToString <> "" AndAlso w_Value.ToString <> "0" Then
                                                    w_PrpX.SetValue(DocDest, w_Value, Nothing)
                                                    w_SetTime += w_Chbx.ValueSeconds
                                                End If
                                            Catch ex2 As Exception
                                                SBOTools.AddLog("CorrigeDocFromSource : Impossible d'affecter la valeur " & w_Value.ToString() & " à la propriété " & w_FieldName & " : " & ex2.Message, 5)
                                            End Try
                                        Catch ex3 As Exception
                                            ' Read errors on the destination and the source are
                                            ' logged separately at level 5, and the property is
                                            ' then left as it is.
                                            SBOTools.AddLog("CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & w_FieldName & " du document destination : " & ex3.Message, 5)
                                        End Try
                                    Catch ex_Field As Exception
                                        SBOTools.AddLog("CorrigeDocFromSource : Impossible de lire le champ Document_Lines." & w_FieldName & " du document source : " & ex_Field.Message, 5)
                                    End Try
                                End If
                            End If
NextField:
                        Next
                    End If

                    Dim w_Suf2Source As SAPbobsCOM.Fields = DocSource.UserFields.Fields
                    Dim w_Suf2Dest As SAPbobsCOM.Fields = DocDest.UserFields.Fields

                    ' User fields are copied position by position for every source field, with no
                    ' exclusion rule, no pDoNotUpdateSalesTree check and no change check, so the
                    ' destination line needs at least as many user fields in the same order; these
                    ' assignments do not affect the returned flag.
                    For w_I As Integer = 0 To w_Suf2Source.Count - 1
                        ' On réaffecte TOUS les champs
                        w_Suf2Dest.Item(w_I).Value = w_Suf2Source.Item(w_I).Value
                    Next


                    ' Moves past the matched destination line so the next source line searches
                    ' after it.
                    LgD += 1
                    If LgD < DocDest.Count Then
                        DocDest.SetCurrentLine(LgD)
                    End If
                Next

                ' supprimer ligne en trop sur document picking
                While LgD < DocDest.Count
                    SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LgD.ToString, 6)
                    ' Destination lines left after the last match are deleted, except component
                    ' lines, which are stepped over; Delete shifts the rest up, so LgD advances
                    ' only on a skip.
                    DocDest.SetCurrentLine(LgD)
                    If DocDest.TreeType = SAPbobsCOM.BoItemTreeTypes.iIngredient Then
                        SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LgD.ToString & ", ItemCode=" & DocDest.ItemCode & " : Impossible ; composant de nomenclature", 2)
                        LgD = LgD + 1
                    Else
                        SBOTools.AddLog("CorrigeDoc : Suppr ligne en trop #" & LgD.ToString & ", ItemCode=" & DocDest.ItemCode, 6)
                        DocDest.Delete()
                        HasChanges = True
                    End If
                End While

                ' Correction du champ PDN21 (AfterLineNumber) pour gérer les lignes non visible dans IXVINOR_POBrut

                w_ArrEx = pDocDest.SpecialLines
                w_ArrEx2 = pDocSource.SpecialLines

                ' Runs to the larger of the two counts, stopping at the end of the destination
                ' special lines. When the destination has more special
                ' lines, the source cursor stays on its last line, so the extra destination lines
                ' take that line's AfterLineNumber.
                For w_Lg As Integer = 0 To CType(Objets.Max(w_ArrEx.Count, w_ArrEx2.Count), Integer) - 1
                    If w_Lg >= w_ArrEx.Count Then
                        Exit For
                    End If
                    w_ArrEx.SetCurrentLine(w_Lg)
                    If w_Lg < w_ArrEx2.Count Then
                        w_ArrEx2.SetCurrentLine(w_Lg)
                    End If
                    If w_ArrEx.AfterLineNumber <> w_ArrEx2.AfterLineNumber Then
                        w_ArrEx.AfterLineNumber = w_ArrEx2.AfterLineNumber
                        HasChanges = True
                    End If
                Next
                ' True when a line was deleted, a copied property differed or an AfterLineNumber
                ' changed; no Update is called, so the changes exist only on pDocDest.
                Return HasChanges
            End Function

            ''' <summary>
            ''' Vide les lignes d'un document SBO.
            ''' </summary>
            ''' <param name="pDoc">Référence du document SBO à vider.</param>
            Public Shared Sub ClearLines(ByRef pDoc As SAPbobsCOM.Documents)
                ' Deletes the first line until one remains, then removes that last line only if
                ' there is one, so an empty document is left untouched.
                While pDoc.Lines.Count > 1
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End While
                If pDoc.Lines.Count > 0 Then
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End If
            End Sub

            ''' <summary>
            ''' Supprimer les N premières lignes d'un document (plus rapide qu'un déplacement de lignes!).
            ''' </summary>
            ''' <param name="pDoc">Document.</param>
            ''' <param name="pCount">nombe de lignes à supprimer.</param>
            Public Shared Sub RemoveFisrtLines(ByRef pDoc As SAPbobsCOM.Documents, ByVal pCount As Integer)
                Dim w_CntTotal As Integer = pDoc.Lines.Count - pCount
                While pDoc.Lines.Count > w_CntTotal
                    pDoc.Lines.SetCurrentLine(0)
                    pDoc.Lines.Delete()
                End While
            End Sub

            ''' <summary>
            ''' Objet permettant la mise à jour des adresses dans un document sur base des informations du document initial (de base).
            ''' </summary>
            ''' <param name="pBaseDoc">Document d'origine.</param>
            ''' <param name="ptargetDoc">Document cible à mettre à jour.</param>
            Public Shared Function UpdateAdressesfromBaseDocument(ByRef pBaseDoc As SAPbobsCOM.Documents, ByRef ptargetDoc As SAPbobsCOM.Documents, Optional pCheck_billTo As Boolean = True, Optional pCheck_ShipTo As Boolean = True) As Integer
                ' The target extension is edited in place and saved through the document's Update
                ' below.
                Dim sbo_BaseAddressExt As SAPbobsCOM.AddressExtension = pBaseDoc.AddressExtension
                Dim sbo_targetAddressExt As SAPbobsCOM.AddressExtension = ptargetDoc.AddressExtension

                Dim w_ModifAddress As Boolean = False
                If pCheck_ShipTo Then
                    ' Ship-to is compared on the Address2 text; when the base has a structured
                    ' ship-to city, all structured fields are copied, otherwise only the Address2
                    ' text is copied.
                    If pBaseDoc.Address2 <> ptargetDoc.Address2 Then
                        w_ModifAddress = True
                        If sbo_BaseAddressExt.ShipToCity <> "" Then
                            sbo_targetAddressExt.ShipToAddress2 = sbo_BaseAddressExt.ShipToAddress2
                            sbo_targetAddressExt.ShipToAddress3 = sbo_BaseAddressExt.ShipToAddress3
                            sbo_targetAddressExt.ShipToBlock = sbo_BaseAddressExt.ShipToBlock
                            sbo_targetAddressExt.ShipToBuilding = sbo_BaseAddressExt.ShipToBuilding
                            sbo_targetAddressExt.ShipToCity = sbo_BaseAddressExt.ShipToCity
                            sbo_targetAddressExt.ShipToCountry = sbo_BaseAddressExt.ShipToCountry
                            sbo_targetAddressExt.ShipToCounty = sbo_BaseAddressExt.ShipToCounty
                            sbo_targetAddressExt.ShipToGlobalLocationNumber = sbo_BaseAddressExt.ShipToGlobalLocationNumber
                            sbo_targetAddressExt.ShipToState = sbo_BaseAddressExt.ShipToState
                            sbo_targetAddressExt.ShipToStreet = sbo_BaseAddressExt.ShipToStreet
                            sbo_targetAddressExt.ShipToStreetNo = sbo_BaseAddressExt.ShipToStreetNo
                            sbo_targetAddressExt.ShipToZipCode = sbo_BaseAddressExt.ShipToZipCode
                        Else
                            ptargetDoc.Address2 = pBaseDoc.Address2
                        End If
                    End If
                End If

                If pCheck_billTo Then
                    ' Same rule for bill-to, compared on Address and decided by BillToCity.
                    If pBaseDoc.Address <> ptargetDoc.Address Then
                        w_ModifAddress = True
                        If sbo_BaseAddressExt.BillToCity <> "" Then
                            sbo_targetAddressExt.BillToAddress2 = sbo_BaseAddressExt.BillToAddress2
                            sbo_targetAddressExt.BillToAddress3 = sbo_BaseAddressExt.BillToAddress3
                            sbo_targetAddressExt.BillToBlock = sbo_BaseAddressExt.BillToBlock
                            sbo_targetAddressExt.BillToBuilding = sbo_BaseAddressExt.BillToBuilding
                            sbo_targetAddressExt.BillToCity = sbo_BaseAddressExt.BillToCity
                            sbo_targetAddressExt.BillToCountry = sbo_BaseAddressExt.BillToCountry
                            sbo_targetAddressExt.BillToCounty = sbo_BaseAddressExt.BillToCounty
                            sbo_targetAddressExt.BillToGlobalLocationNumber = sbo_BaseAddressExt.BillToGlobalLocationNumber
                            sbo_targetAddressExt.BillToState = sbo_BaseAddressExt.BillToState
                            sbo_targetAddressExt.BillToStreet = sbo_BaseAddressExt.BillToStreet
                            sbo_targetAddressExt.BillToStreetNo = sbo_BaseAddressExt.BillToStreetNo
                            sbo_targetAddressExt.BillToZipCode = sbo_BaseAddressExt.BillToZipCode
                        Else
                            ptargetDoc.Address = pBaseDoc.Address
                        End If
                    End If
                End If

                ' Update is called only when an address differed; -1 means Update returned a
                ' non-zero code, and 0 means it saved or there was nothing to change.
                If w_ModifAddress Then
                    If ptargetDoc.Update <> 0 Then
                        Return -1
                    Else
                        Return 0
                    End If
                Else
                    Return 0
                End If

            End Function

            Private Enum enumAddOrUpdateMethode As Integer
                Add = 0
                Update = 1
            End Enum

        End Class

        ''' <summary>
        ''' Hands out DI API business objects from one Company and keeps each one in ColObject so
        ''' Dispose can release them together; objects obtained elsewhere are not tracked.
        ''' </summary>
        Public Class BusinessObjectManager
            Implements IDisposable

            Private disposedValue As Boolean = False        ' Pour détecter les appels redondants.
            Private ColObject As New Collection             ' Collection des objets SBO créés par la classe (et à supprimer
            ' à la suppresssion de celle-ci)
            Dim m_SboComp As SAPbobsCOM.Company             ' Objet Company SBO.

            ''' <summary>
            ''' Releases each tracked COM object once and ignores release errors; the disposing flag
            ''' is not used, and disposedValue makes later calls do nothing.
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    For Each Obj As Object In ColObject
                        Try
                            Marshal.ReleaseComObject(Obj)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                Me.disposedValue = True
            End Sub

            Public Function GetBusinessObject(Obj As SAPbobsCOM.BoObjectTypes) As Object
                ' The object is added to ColObject before it is returned, so Dispose releases it
                ' even if the caller still holds it.
                Dim w_Obj As Object = m_SboComp.GetBusinessObject(Obj)
                ColObject.Add(w_Obj)
                Return w_Obj
            End Function

            ''' <summary>
            ''' Without a Company argument, the shared SBOTools.SBOcomp is used.
            ''' </summary>
            Sub New(Optional ByRef pSbocomp As SAPbobsCOM.Company = Nothing)
                If pSbocomp Is Nothing Then
                    m_SboComp = SBOTools.SBOcomp
                Else
                    m_SboComp = pSbocomp
                End If
            End Sub

            ' Ce code a été ajouté par Visual Basic pour permettre l'implémentation correcte du modèle pouvant être supprimé.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Ne modifiez pas ce code. Placez le code de nettoyage dans Dispose(ByVal disposing As Boolean).
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

        End Class

        Partial Public Class UserMetaDataDefinitionsManager

            ''' <summary>
            ''' Must hold an OUTB table with TableName, Descr, ObjectType and Archivable columns
            ''' before AddDef_UserTableMD is called.
            ''' </summary>
            Public ds As DataSet

            ''' <summary>
            ''' Adds one OUTB row per call, storing TableType as its integer value and Archivable as
            ''' Y or N, with N used when the property cannot be read.
            ''' </summary>
            Public Sub AddDef_UserTableMD(ByRef SBOudt As SAPbobsCOM.UserTablesMD)

                Dim UserOUTB As DataTable = ds.Tables("OUTB")
                Dim NewRow As DataRow = UserOUTB.NewRow()

                With SBOudt
                    NewRow("TableName") = .TableName
                    NewRow("Descr") = .TableDescription
                    NewRow("ObjectType") = CInt(SBOudt.TableType)
                    Try
                        NewRow("Archivable") = IIf(.Archivable = SAPbobsCOM.BoYesNoEnum.tYES, "Y", "N")
                    Catch ex As Exception
                        NewRow("Archivable") = "N"
                    End Try

                    UserOUTB.Rows.Add(NewRow)
                End With

            End Sub


        End Class

    End Class

End Class
