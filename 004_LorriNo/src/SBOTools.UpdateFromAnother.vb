' Copies the field values of one SAPbobsCOM business object onto another of the same type by
' reflection over the COM interface of the named type. Single objects are copied property by
' property. Collection types, meaning those with a Count, are walked line by line. Nested
' SAPbobsCOM objects are copied by recursive calls that share the same exclusion list, log writer
' and concordance tables. Concordance tables translate coded values between source and destination
' through a common label, and Items_Prices lines are matched by price list when such a table
' exists. Errors are not thrown to the caller but recorded in the shared LastError values and the
' optional log.
Imports System.Windows.Forms
Imports System.Data.SqlClient

Imports LorriNo.SBOApplication.XMLTools


Partial Public Class SBOTools

    ''' <summary>
    ''' pTypeObjSBO is the type name without its namespace, such as Items or Document_Lines.
    ''' exclusions holds property or user-field names to skip at every depth. pConcordanceSrc and
    ''' pConcordanceDst are keyed by property name, and each entry is itself a Hashtable: the source
    ''' one maps a source value to a label, and the destination one maps that label to the
    ''' destination value. ModifOnlyOne only affects collection types and is not passed to recursive
    ''' calls.
    ''' </summary>
    Public Shared Sub UpdateSboObjectFromAnother(ByRef pObjectSource As Object, _
                                                  ByRef pObjectDest As Object, _
                                                  ByVal pTypeObjSBO As String, _
                                                  Optional ByVal exclusions As System.Collections.ArrayList = Nothing, _
                                                  Optional ByRef ofileLog As IO.StreamWriter = Nothing, _
                                                  Optional ByVal ModifOnlyOne As Boolean = False, _
                                                  Optional ByVal pConcordanceSrc As Hashtable = Nothing, _
                                                  Optional ByVal pConcordanceDst As Hashtable = Nothing)

        Try
            Dim oType As Type
            Dim oProperty As System.Reflection.PropertyInfo
            Dim oPropertyInterf As System.Reflection.PropertyInfo
            Dim oValueFieldSrc As Object
            Dim oValueFieldDst As Object
            Dim oValeur As New Object
            Dim bIsModified As Boolean = False

            Dim pTypeObjInterf As String

            Dim oConcorSrc As Hashtable
            Dim oConcorDst As Hashtable
            Dim IdxSrc As String = ""
            Dim LibSrc As String = ""

            ' Defaulting to empty collections lets every later Contains and lookup run without
            ' null checks, and the same instances are passed down to every recursive call.
            If (exclusions Is Nothing) Then
                exclusions = New Collections.ArrayList
            End If

            If pConcordanceSrc Is Nothing Then
                pConcordanceSrc = New Hashtable()
            End If
            If pConcordanceDst Is Nothing Then
                pConcordanceDst = New Hashtable()
            End If

            ' Resolves the class by assembly-qualified name, case-insensitively and without
            ' throwing. An unknown name leaves oType as Nothing, so the GetInterface call below
            ' throws and the outer handler records the error.
            oType = System.Type.GetType("SAPbobsCOM." + pTypeObjSBO + ",Interop.SAPbobsCOM", False, True)

            ' Properties are read through the matching interface, so Items becomes IItems, and
            ' every GetProperty, GetMethod and property list below comes from that interface.
            pTypeObjInterf = "I" + pTypeObjSBO

            oType = oType.GetInterface(pTypeObjInterf)

            If Not ofileLog Is Nothing Then
                ofileLog.WriteLine("Début de la copie de l'objet de type " + pTypeObjSBO)
            End If


            ' A Count property marks a collection of lines. Without it, the object is a single
            ' record whose properties are copied once.
            If oType.GetProperty("Count") Is Nothing Then ' Cas de SBObject

                For Each oPropertyInterf In oType.GetProperties

                    ' The indexed Properties member is copied for indexes 1 to 64, each passed as
                    ' the single index argument to both GetValue and SetValue. The whole range is
                    ' skipped when its name is excluded.
                    If oPropertyInterf.Name = "Properties" AndAlso Not exclusions.Contains(oPropertyInterf.Name) Then ' Cas des UserFields
                        For i As Integer = 1 To 64
                            oValeur = New Object(0) {}
                            oValeur(0) = i
                            oPropertyInterf.SetValue(pObjectDest, oPropertyInterf.GetValue(pObjectSource, oValeur), oValeur)
                            If Not ofileLog Is Nothing Then
                                ofileLog.WriteLine("Copie de " + oPropertyInterf.Name + "(" + i.ToString + ")")
                            End If
                        Next
                    Else

                        ' Property types in the SAPbobsCOM namespace that are neither Bo-prefixed
                        ' nor enums are treated as sub-objects; any other type counts as a plain
                        ' value.
                        If oPropertyInterf.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not oPropertyInterf.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not oPropertyInterf.PropertyType.ToString.EndsWith("Enum") Then
                            ' Test si c'est un autre objet. Cas où la propriété est aussi un objet SBO

                            If oPropertyInterf.Name = "Browser" OrElse exclusions.Contains(oPropertyInterf.Name) Then
                                ' Browser is always skipped here, as are excluded names.
                                Continue For
                            End If

                            If Not ofileLog Is Nothing Then
                                ofileLog.WriteLine("Copie du SousObjet " + oPropertyInterf.Name + " de l'objet " + pTypeObjSBO)
                            End If
                            Try
                                Dim oPropSrc, oPropDst As Object
                                ' The sub-object is fetched from both sides and copied by
                                ' recursion with the namespace prefix removed, so
                                ' SAPbobsCOM.Document_Lines recurses as Document_Lines. The
                                ' recursive call handles its own errors, so this Catch only sees
                                ' failures while reading the sub-objects.
                                oPropSrc = oPropertyInterf.GetValue(pObjectSource, Nothing)
                                oPropDst = oPropertyInterf.GetValue(pObjectDest, Nothing)
                                UpdateSboObjectFromAnother(oPropSrc, oPropDst, oPropertyInterf.PropertyType.ToString.Substring("SAPbobsCOM.".Length), _
                                    exclusions, ofileLog, , pConcordanceSrc, pConcordanceDst)
                            Catch ex As Exception
                                If Not ofileLog Is Nothing Then
                                    ofileLog.WriteLine("Copie du SousObjet " + oPropertyInterf.Name + " de l'objet " + pTypeObjSBO + " : L'objet est inaccessible.")
                                End If
                            End Try

                        Else

                            ' Only writable, non-excluded properties are copied; read-only ones
                            ' are skipped without a log entry.
                            If oPropertyInterf.CanWrite = True AndAlso Not exclusions.Contains(oPropertyInterf.Name) Then
                                Try
                                    If Not ofileLog Is Nothing Then
                                        ofileLog.WriteLine("Copie du membre " + oPropertyInterf.Name + " de l'objet " + pTypeObjSBO)
                                    End If

                                    ' Without a concordance entry on both sides, the value is
                                    ' copied as is, and only when it differs, so unchanged fields
                                    ' are not rewritten.
                                    If pConcordanceSrc(oPropertyInterf.Name) Is Nothing OrElse pConcordanceDst(oPropertyInterf.Name) Is Nothing Then
                                        If oPropertyInterf.GetValue(pObjectDest, Nothing) <> oPropertyInterf.GetValue(pObjectSource, Nothing) Then
                                            oPropertyInterf.SetValue(pObjectDest, oPropertyInterf.GetValue(pObjectSource, Nothing), Nothing)
                                        End If
                                    Else
                                        'traitement de la Concordance

                                        oConcorSrc = pConcordanceSrc(oPropertyInterf.Name)
                                        oConcorDst = pConcordanceDst(oPropertyInterf.Name)

                                        ' Worked example: a source value of 3 gives the label
                                        ' Retail through pConcordanceSrc, and Retail gives 5
                                        ' through pConcordanceDst. That 5 is written to the
                                        ' destination, parsed as an integer when the property is
                                        ' Int32. A label missing from the destination table raises
                                        ' the Index marker.
                                        If oPropertyInterf.GetValue(pObjectSource, Nothing).ToString <> "" Then
                                            IdxSrc = oPropertyInterf.GetValue(pObjectSource, Nothing).ToString
                                            LibSrc = oConcorSrc(IdxSrc)
                                            oValueFieldDst = oConcorDst(LibSrc.ToString)

                                            If oValueFieldDst Is Nothing Then
                                                Throw New Exception("Index")
                                            End If

                                            If oPropertyInterf.GetValue(pObjectDest, Nothing) <> oValueFieldDst Then
                                                Select Case oPropertyInterf.PropertyType.Name.ToUpper
                                                    Case "INT32" : oPropertyInterf.SetValue(pObjectDest, Int32.Parse(oValueFieldDst), Nothing)
                                                    Case Else : oPropertyInterf.SetValue(pObjectDest, oValueFieldDst, Nothing)
                                                End Select
                                            End If
                                        Else
                                            ' An empty source value clears string-like properties
                                            ' to an empty string and leaves Int32 properties
                                            ' untouched.
                                            Select Case oPropertyInterf.PropertyType.Name.ToUpper
                                                Case "INT32"
                                                Case Else : oPropertyInterf.SetValue(pObjectDest, "", Nothing)
                                            End Select
                                        End If
                                    End If

                                Catch ex As Exception
                                    ' Only the Index marker escapes, rewrapped with the property
                                    ' name and the looked-up values, and it ends the copy of the
                                    ' current object in the outer handler. Any other failure on
                                    ' one property is dropped, and the loop moves on.
                                    If (ex.Message = "Index") Then
                                        Throw New Exception("La valeur n'existe pas" + " (" + oPropertyInterf.Name + ") (IdxSrc=" + IdxSrc + ", LibSrc=" + LibSrc + ") " + ex.StackTrace)

                                    End If
                                End Try
                            End If
                        End If
                    End If
                Next
            Else
                ' Source lines are walked with a 1-based counter, while SetCurrentLine takes a
                ' 0-based position, so line i is selected with i - 1.
                For i As Integer = 1 To oType.GetProperty("Count").GetValue(pObjectSource, Nothing)

                    ' Type names ending in Fields are user-field collections and take the
                    ' Item-based branch further down instead of the line logic.
                    If Not pTypeObjSBO.EndsWith("Fields") Then
                        ' With ModifOnlyOne, the loop stops before the next line once this loop
                        ' has added a line or changed a value, so the copy ends after the first
                        ' changed line. This early Return also skips the closing log entry.
                        If bIsModified And ModifOnlyOne Then
                            Return
                        End If
                        If Not ofileLog Is Nothing Then
                            ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ")")
                        End If
                        oValeur = New Object
                        oValeur = New Object(0) {}
                        oValeur(0) = i - 1

                        oType.GetMethod("SetCurrentLine").Invoke(pObjectSource, oValeur)

                        ' For Items_Prices with a PriceList concordance on both sides, the
                        ' destination line is found by translated price list instead of by
                        ' position. The source PriceList is mapped to a label, the label to a
                        ' destination price list, and then destination lines are scanned for that
                        ' value.
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso pConcordanceSrc("PriceList") IsNot Nothing AndAlso pConcordanceDst("PriceList") IsNot Nothing Then
                            'Recherche du n° de line par rapport à la priceList
                            'traitement de la Concordance
                            oConcorSrc = pConcordanceSrc("PriceList")
                            oConcorDst = pConcordanceDst("PriceList")

                            LibSrc = oConcorSrc(oType.GetProperty("PriceList").GetValue(pObjectSource, Nothing).ToString)
                            ' Source price lists without a label are skipped, as are those with no
                            ' matching destination line.
                            If LibSrc Is Nothing Then
                                GoTo LigneSuivante
                            End If

                            Dim idxLineDest As Integer = oConcorDst(LibSrc.ToString)

                            'recherche de la ligne
                            Dim oValeurDest As Object
                            oValeurDest = New Object
                            oValeurDest = New Object(0) {}
                            For j As Integer = 1 To CInt(oType.GetProperty("Count").GetValue(pObjectDest, Nothing))
                                oValeurDest(0) = j - 1
                                oType.GetMethod("SetCurrentLine").Invoke(pObjectDest, oValeurDest)
                                ' The scan leaves the destination positioned on the matching line;
                                ' reaching the last line without a match jumps to the next source
                                ' line.
                                If idxLineDest = oType.GetProperty("PriceList").GetValue(pObjectDest, Nothing) Then
                                    'ligne trouvée
                                    Exit For
                                ElseIf j = oType.GetProperty("Count").GetValue(pObjectDest, Nothing) Then
                                    'code non trouvé
                                    GoTo LigneSuivante
                                End If
                            Next
                        Else
                            ' Otherwise, lines are matched by position: line i is reused when the
                            ' destination has at least i lines, and otherwise Add appends one,
                            ' which counts as a modification.
                            If oType.GetProperty("Count").GetValue(pObjectDest, Nothing) >= i Then
                                oType.GetMethod("SetCurrentLine").Invoke(pObjectDest, oValeur)
                            Else
                                oType.GetMethod("Add").Invoke(pObjectDest, Nothing)
                                bIsModified = True
                            End If
                        End If


                        ' Each property of the current line is copied with the same rules as for a
                        ' single object, except that writes here also set bIsModified.
                        For Each oProperty In oType.GetProperties
                            If oProperty.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso Not oProperty.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso Not oProperty.PropertyType.ToString.EndsWith("Enum") Then
                                ' Test si c'est un autre objet. Cas où la propriété est aussi un objet SBO 
                                If Not ofileLog Is Nothing Then
                                    ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : Copie du Sous Objet " + oProperty.Name)
                                End If
                                If Not exclusions.Contains(oProperty.Name) Then
                                    Try
                                        ' Here oValueFieldDst holds the source sub-object and
                                        ' oValueFieldSrc the destination one, matching the
                                        ' argument order of the recursive call.
                                        oValueFieldDst = oProperty.GetValue(pObjectSource, Nothing)
                                        oValueFieldSrc = oProperty.GetValue(pObjectDest, Nothing)
                                        UpdateSboObjectFromAnother(oValueFieldDst, oValueFieldSrc, oProperty.PropertyType.ToString.Substring("SAPbobsCOM.".Length), _
                                                  exclusions, ofileLog, , pConcordanceSrc, pConcordanceDst)
                                    Catch ex As Exception
                                        If Not ofileLog Is Nothing Then
                                            ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : Copie du Sous Objet " + oProperty.Name + "  : L'objet est inaccessible.")
                                        End If
                                    End Try
                                End If
                            Else
                                ' Test si c'est un champs modifiable
                                If oProperty.CanWrite = True AndAlso Not exclusions.Contains(oProperty.Name) Then
                                    Try
                                        If Not ofileLog Is Nothing Then
                                            ofileLog.WriteLine("Copie du SousObjet indéxé " + pTypeObjSBO + " (" + i.ToString + ") : membre " + oProperty.Name)
                                        End If


                                        If pConcordanceSrc(oProperty.Name) Is Nothing OrElse pConcordanceDst(oProperty.Name) Is Nothing Then
                                            If oProperty.GetValue(pObjectDest, Nothing) <> oProperty.GetValue(pObjectSource, Nothing) Then
                                                oProperty.SetValue(pObjectDest, oProperty.GetValue(pObjectSource, Nothing), Nothing)
                                                bIsModified = True
                                            End If
                                        Else
                                            'traitement de la Concordance
                                            oConcorSrc = pConcordanceSrc(oProperty.Name)
                                            oConcorDst = pConcordanceDst(oProperty.Name)

                                            If oProperty.GetValue(pObjectSource, Nothing).ToString <> "" Then
                                                LibSrc = oConcorSrc(oProperty.GetValue(pObjectSource, Nothing).ToString)
                                                ' Unlike the single-object branch, a source value
                                                ' missing from the source concordance also raises
                                                ' the Index marker.
                                                If LibSrc Is Nothing Then
                                                    Throw New Exception("Index")
                                                End If
                                                oValueFieldDst = oConcorDst(LibSrc.ToString)

                                                If oValueFieldDst Is Nothing Then
                                                    Throw New Exception("Index")
                                                End If

                                                If oProperty.GetValue(pObjectDest, Nothing) <> oValueFieldDst Then
                                                    Select Case oProperty.PropertyType.Name.ToUpper
                                                        Case "INT32" : oProperty.SetValue(pObjectDest, Int32.Parse(oValueFieldDst), Nothing)
                                                        Case Else : oProperty.SetValue(pObjectDest, oValueFieldDst, Nothing)
                                                    End Select
                                                    bIsModified = True
                                                End If
                                            Else
                                                Select Case oProperty.PropertyType.Name.ToUpper
                                                    Case "INT32"
                                                    Case Else : oProperty.SetValue(pObjectDest, "", Nothing)
                                                End Select
                                                ' Clearing counts as a modification even for Int32
                                                ' properties, which are left as they were.
                                                bIsModified = True
                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' As above, only the Index marker escapes, ending the copy
                                        ' of this collection; other failures skip just the
                                        ' property.
                                        If (ex.Message = "Index") Then
                                            Throw New Exception("La valeur n'existe pas" + " (" + oProperty.Name + ")")
                                        End If
                                    End Try
                                End If
                            End If
                        Next

                    Else
                        ' Cas du UserFields
                        oValeur = New Object
                        ' User fields are read by 0-based position from the source, then looked up
                        ' by name in the destination, so the two objects may list their fields in
                        ' different orders.
                        oValeur = New Object(0) {}
                        oValeur(0) = i - 1

                        Dim oValueFieldSrcSBO As SAPbobsCOM.Field = Nothing
                        Dim oValueFieldDstSBO As SAPbobsCOM.Field = Nothing
                        oValueFieldSrcSBO = oType.GetMethod("Item").Invoke(pObjectSource, oValeur)

                        oValeur = New Object
                        oValeur = New Object(0) {}
                        oValeur(0) = oValueFieldSrcSBO.Name
                        If Not ofileLog Is Nothing Then
                            ofileLog.WriteLine("Copie du UserFields " + oValueFieldSrcSBO.Name)
                        End If
                        ' A destination without that field, or a value that cannot be written, is
                        ' skipped silently. Excluded field names are compared but never written.
                        Try
                            oValueFieldDstSBO = oType.GetMethod("Item").Invoke(pObjectDest, oValeur)
                            If oValueFieldDstSBO.Value <> oValueFieldSrcSBO.Value Then
                                If Not exclusions.Contains(oValueFieldSrcSBO.Name) Then
                                    oValueFieldDstSBO.Value = oValueFieldSrcSBO.Value
                                End If
                            End If

                        Catch
                        End Try

                        ' Both Field wrappers are released on every iteration, whatever happened
                        ' above, so COM references are not held across the loop.
                        If Not oValueFieldSrcSBO Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(oValueFieldSrcSBO)
                        End If
                        If Not oValueFieldDstSBO Is Nothing Then
                            Runtime.InteropServices.Marshal.ReleaseComObject(oValueFieldDstSBO)
                        End If

                    End If
' Target of the GoTo jumps that skip a source price line.
LigneSuivante:
                Next
            End If
            If Not ofileLog Is Nothing Then
                ofileLog.WriteLine("Fin de la copie de l'objet de type " + pTypeObjSBO)
            End If

        Catch ex As Exception
            ' Failures inside the Try reach the caller only through these three values and the
            ' log, and the Sub returns normally.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie de l'objet " + pTypeObjSBO + " : " + ex.Message
            LastErrorSource = ex.StackTrace
            If Not ofileLog Is Nothing Then
                ofileLog.WriteLine("Une exception s'est produite lors de la copie de l'objet " + pTypeObjSBO + " : " + ex.Message + ex.StackTrace)
            End If
        End Try
    End Sub

End Class
