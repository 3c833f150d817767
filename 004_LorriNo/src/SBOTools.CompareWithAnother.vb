' Compares two SAP Business One DI API objects of the same type and reports whether they match, by
' reflecting over the SAPbobsCOM interface named "I" plus the type name.
' CompareSboObjectFromAnother handles three shapes. A single object has its scalar properties
' compared and its nested SAPbobsCOM objects compared by recursion. A line collection, with Count
' and SetCurrentLine, has its lines paired up (through a price-list concordance or through
' checkAllLines) and then compared. A Fields collection is matched by field name. The same
' exclusion list, log writer and three concordance tables are passed down through every recursive
' call. With a log writer every difference is written as a semicolon-separated line and comparison
' continues; without one the first difference returns False.
Partial Public Class SBOTools
#Region "Variables"
#End Region
#Region "function"
    ''' <summary>
    '''  Comparer deux objet SBO
    ''' </summary>
    Public Shared Function CompareSboObjectFromAnother(ByRef pObjectSource As Object,
                 ByRef pObjectDest As Object,
                 ByVal pTypeObjSBO As String,
                 Optional ByVal exclusions As ArrayList = Nothing,
         Optional ByRef ofileLog As System.IO.StreamWriter = Nothing,
                 Optional ByVal pConcordanceSrc As System.Collections.Hashtable = Nothing,
                 Optional ByVal pConcordanceDst As System.Collections.Hashtable = Nothing,
                 Optional ByVal pConcordanceDstReverse As System.Collections.Hashtable = Nothing) As Boolean

        ' The three concordance tables are keyed by property name and each holds an inner
        ' Hashtable. pConcordanceSrc maps a source value, as text, to a shared key.
        ' pConcordanceDst maps that key to the value expected in the destination.
        ' pConcordanceDstReverse maps a destination value back to its key and is used only to make
        ' log lines readable. Returns True only if no difference was found; any exception reaching
        ' the outer handler makes it False.
        Try
            Dim oType As Type
            Dim oProp As System.Reflection.PropertyInfo
            Dim values As Object = New Object

            ' Defaulting to empty collections lets the later Contains and indexer calls run
            ' without null checks. A Hashtable indexer returns Nothing for a missing key, which
            ' sends a property down the direct-comparison path.
            If exclusions Is Nothing Then
                exclusions = New ArrayList
            End If

            Dim ofield, ofieldDst As SAPbobsCOM.Field
            Dim oconcordanceFldDst, oconcordanceFldDstReverse As Collections.Hashtable
            Dim oconcordanceFld As Collections.Hashtable
            Dim key As String = ""
            Dim key_Reverse As String = ""
            Dim OBJvalDst As Object
            ' Set to False on each logged difference. It is only returned at the end, when a log
            ' writer allowed comparison to continue past differences.
            Dim compareresult As Boolean = True
            If pConcordanceSrc Is Nothing Then pConcordanceSrc = New System.Collections.Hashtable
            If pConcordanceDst Is Nothing Then pConcordanceDst = New System.Collections.Hashtable
            If pConcordanceDstReverse Is Nothing Then pConcordanceDstReverse = New System.Collections.Hashtable

            ' bind type
            oType = Type.GetType("SAPbobsCOM." + pTypeObjSBO + ",Interop.SAPbobsCOM", False, True)
            ' GetType is called with throwOnError False and ignoreCase True, so an unknown type
            ' name gives Nothing and this GetInterface call throws, landing in the outer Catch.
            ' The presence of a Count property on the interface is what separates a collection
            ' from a single object.
            If oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count") Is Nothing Then
                For Each oProp In oType.GetInterface("I" + pTypeObjSBO).GetProperties
                    ' The indexed "Properties" property is read for indexes 1 to 64, passing each
                    ' index as the single argument in the values array, with the same index used
                    ' on both objects.
                    If oProp.Name = "Properties" AndAlso Not exclusions.Contains(oProp.Name) Then
                        For i As Integer = 1 To 64
                            values = New Object(0) {}
                            values(0) = i
                            ' Values are compared with late-bound <>, so numbers, strings and
                            ' enums are compared as their runtime types.
                            If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, values) <> oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, values) Then
                                ' With a log writer the difference is recorded and the loop goes
                                ' on; without one the method stops at the first mismatch. The same
                                ' pattern repeats throughout.
                                If ofileLog IsNot Nothing Then
                                    ofileLog.WriteLine(oProp.Name & "(" & i.ToString & ");'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, values).ToString.Replace(vbCr, " ") & "';'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, values).ToString.Replace(vbCr, " ") & "'")
                                    compareresult = False
                                Else
                                    Return False
                                End If
                            End If
                        Next
                    ElseIf oProp.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                    Not oProp.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                    Not oProp.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") AndAlso
                    oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" AndAlso
                    oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" AndAlso
                    oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" AndAlso
                    oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" AndAlso
                    oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then
                        ' Properties whose type is a SAPbobsCOM class are compared by recursion.
                        ' Enums (names starting with SAPbobsCOM.Bo, ItemTypeEnum and the listed
                        ' enum names) are filtered out above and fall to the scalar branch. The
                        ' type name passed down is the property type without its "SAPbobsCOM."
                        ' prefix, so SAPbobsCOM.Items_Prices becomes Items_Prices.
                        If oProp.Name <> "Browser" AndAlso Not exclusions.Contains(oProp.Name) Then
                            ' An exception while reading or recursing into a sub-object is
                            ' swallowed, so that property counts as equal. A False returned by the
                            ' recursive call still propagates.
                            Try
                                Dim ObjectSource = oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing)
                                Dim ObjectDest = oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing)
                                If Not CompareSboObjectFromAnother(ObjectSource, ObjectDest, oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                    If ofileLog IsNot Nothing Then
                                        compareresult = False
                                    Else
                                        Return False
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    ElseIf oProp.CanWrite AndAlso Not exclusions.Contains(oProp.Name) Then
                        ' Only writable scalar properties reach here; read-only ones are skipped
                        ' entirely. Exceptions here are swallowed, which treats the property as
                        ' equal.
                        Try
                            ' The concordance path is taken only when all three tables have an
                            ' entry for this property name; if any one is missing, the raw values
                            ' are compared directly.
                            If pConcordanceSrc(oProp.Name) Is Nothing OrElse pConcordanceDst(oProp.Name) Is Nothing OrElse pConcordanceDstReverse(oProp.Name) Is Nothing Then
                                If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing) <> oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing) Then
                                    If ofileLog IsNot Nothing Then
                                        ' Log line format is Name;'source';'destination'. Carriage
                                        ' returns are replaced by spaces so each difference stays
                                        ' on one log line.
                                        ofileLog.WriteLine(oProp.Name & ";" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                        compareresult = False
                                    Else
                                        Return False
                                    End If
                                End If
                            Else
                                oconcordanceFld = CType(pConcordanceSrc(oProp.Name), Collections.Hashtable)
                                oconcordanceFldDst = CType(pConcordanceDst(oProp.Name), Collections.Hashtable)
                                oconcordanceFldDstReverse = CType(pConcordanceDstReverse(oProp.Name), Collections.Hashtable)
                                ' Example: the source holds 5 and pConcordanceSrc(name) maps "5"
                                ' to "EUR", while pConcordanceDst(name) maps "EUR" to "7". If the
                                ' destination holds 7 they match. If it holds 8, the line is
                                ' logged with the key that pConcordanceDstReverse gives for "8".
                                key = oconcordanceFld(oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString)
                                key_Reverse = oconcordanceFldDstReverse(oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString)
                                ' An unmapped source value gives a Nothing key, so the destination
                                ' lookup is skipped and the "Index introuvable" branch below
                                ' reports it.
                                OBJvalDst = If(key Is Nothing, Nothing, oconcordanceFldDst(key))
                                If OBJvalDst IsNot Nothing Then
                                    ' Matching values need no action; only the Else branch records
                                    ' a difference.
                                    If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString = OBJvalDst.ToString Then
                                    Else
                                        If ofileLog IsNot Nothing Then
                                            ofileLog.WriteLine(oProp.Name & ";" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "' (" & key & ");" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "' (" & key_Reverse & ");" & "'")
                                            compareresult = False
                                        Else
                                            Return False
                                        End If
                                    End If
                                Else
                                    If ofileLog IsNot Nothing Then
                                        ' key_Reverse shows which key the destination's current
                                        ' value maps to, and is blank when that value is unmapped.
                                        ofileLog.WriteLine(oProp.Name & ";" & key & ";Index introuvable (Valeur Actuelle : " & key_Reverse & ");'")
                                        compareresult = False
                                    Else
                                        Return False
                                    End If
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Next
            Else
                ' Collections whose type name ends in "Fields" are matched by field name in the
                ' last branch. Other collections are walked line by line with SetCurrentLine.
                If Not pTypeObjSBO.EndsWith("Fields") Then
                    ' A different line count is logged when a writer exists, but the method
                    ' returns False in either case. Lines of collections of unequal size are
                    ' therefore never compared.
                    If oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing) <> oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing) Then
                        If ofileLog IsNot Nothing Then
                            ofileLog.WriteLine(pTypeObjSBO & ";" & "nombre d'éléments différents" & ";" & "nombre d'éléments différents")
                            compareresult = False
                        Else
                            Return False
                        End If
                        Return False
                    End If
                    ' Count is read from the source. Each iteration positions the source on
                    ' zero-based line no_line - 1, then chooses the destination line to compare
                    ' against.
                    For no_line As Integer = 1 To CType(oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing), Integer)
                        values = New Object
                        values = New Object(0) {}
                        values(0) = no_line - 1
                        oType.GetInterface("I" + pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectSource, values)
                        If pTypeObjSBO.EndsWith("Items_Prices") AndAlso pConcordanceSrc("PriceList") IsNot Nothing AndAlso pConcordanceDst("PriceList") IsNot Nothing Then
                            oconcordanceFld = CType(pConcordanceSrc("PriceList"), Collections.Hashtable)
                            oconcordanceFldDst = CType(pConcordanceDst("PriceList"), Collections.Hashtable)
                            key = oconcordanceFld(oType.GetInterface("I" + pTypeObjSBO).GetProperty("PriceList").GetValue(pObjectSource, Nothing))
                            values(0) = oconcordanceFldDst(key) - 1
                        Else

                            ' Otherwise checkAllLines finds the first destination line whose
                            ' scalar properties all equal the current source line. If none matches
                            ' (-1), the destination keeps the same index as the source line.
                            ' checkAllLines moves the destination's current line, but
                            ' SetCurrentLine below repositions it.
                            Dim ilineDest As Integer = checkAllLines(pObjectSource, pObjectDest, pTypeObjSBO, exclusions)
                            If ilineDest <> -1 And ilineDest <> values(0) Then
                                values(0) = ilineDest
                            End If
                        End If
                        ' A negative index can only come from the price-list mapping. It is
                        ' reported below as a missing price list instead of being compared.
                        If values(0) >= 0 Then
                            oType.GetInterface("I" + pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, values)
                            ' Same property filtering as the single-object branch, except that the
                            ' indexed "Properties" property and the "Browser" exclusion are not
                            ' handled here. Log lines also carry the line number.
                            For Each oProp In oType.GetInterface("I" + pTypeObjSBO).GetProperties
                                If oProp.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso
                        Not oProp.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso
                        Not oProp.PropertyType.ToString.StartsWith("SAPbobsCOM.ItemTypeEnum") AndAlso
                        oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "OperationCode347Enum" AndAlso
                        oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupBaseObjectEnum" AndAlso
                        oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "DiscountGroupRelationsEnum" AndAlso
                        oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "ShaamGroupEnum" AndAlso
                        oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length) <> "AssesseeTypeEnum" Then
                                    Try
                                        If Not exclusions.Contains(oProp.Name) Then
                                            Dim ObjectSource = oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing)
                                            Dim ObjectDest = oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing)
                                            If Not CompareSboObjectFromAnother(ObjectSource, ObjectDest, oProp.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, pConcordanceSrc, pConcordanceDst, pConcordanceDstReverse) Then
                                                If ofileLog IsNot Nothing Then
                                                    compareresult = False
                                                Else
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                ElseIf oProp.CanWrite AndAlso Not exclusions.Contains(oProp.Name) Then
                                    Try
                                        If pConcordanceSrc(oProp.Name) Is Nothing OrElse pConcordanceDst(oProp.Name) Is Nothing OrElse pConcordanceDstReverse(oProp.Name) Is Nothing Then
                                            If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing) <> oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing) Then
                                                If ofileLog IsNot Nothing Then
                                                    ofileLog.WriteLine(oProp.Name & " (Ligne " & no_line.ToString & ");" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString.Replace(vbCr, " ") & "';" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'")
                                                    compareresult = False
                                                Else
                                                    Return False
                                                End If
                                            End If
                                        Else
                                            oconcordanceFld = CType(pConcordanceSrc(oProp.Name), Collections.Hashtable)
                                            oconcordanceFldDst = CType(pConcordanceDst(oProp.Name), Collections.Hashtable)
                                            oconcordanceFldDstReverse = CType(pConcordanceDstReverse(oProp.Name), Collections.Hashtable)
                                            key = oconcordanceFld(oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString)
                                            key_Reverse = oconcordanceFldDstReverse(oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString)
                                            OBJvalDst = If(key Is Nothing, Nothing, oconcordanceFldDst(key))
                                            If OBJvalDst IsNot Nothing Then
                                                ' Here the destination text is compared with
                                                ' OBJvalDst through late binding rather than as two
                                                ' strings.
                                                If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString <> OBJvalDst Then
                                                    If ofileLog IsNot Nothing Then
                                                        ofileLog.WriteLine(oProp.Name & " (Ligne " & no_line.ToString & ");" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing).ToString & "'(" & key & ");" & "'" & oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing).ToString.Replace(vbCr, " ") & "'(" & key_Reverse & ")")
                                                        compareresult = False
                                                    Else
                                                        Return False
                                                    End If
                                                End If
                                            Else
                                                If ofileLog IsNot Nothing Then
                                                    ofileLog.WriteLine(oProp.Name & " (Ligne " & no_line.ToString & ");" & key & ";Index introuvable (Valeur Actuelle : " & key_Reverse & ");'")
                                                    compareresult = False
                                                Else
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                        Else
                            If ofileLog IsNot Nothing Then

                                ' key still holds the price-list key looked up in this iteration,
                                ' and is printed as empty when Nothing.
                                ofileLog.WriteLine((pTypeObjSBO & " (Ligne " & no_line.ToString & ");") + IIf(key Is Nothing, "", key) + ";Liste de prix introuvable")
                                compareresult = False
                            Else
                                Return False
                            End If
                        End If
                    Next
                Else
                    ' Fields are walked by source index, but only while the destination has at
                    ' least no_line fields. Source fields beyond the destination count are skipped
                    ' without any log entry.
                    For no_line As Integer = 1 To CType(oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectSource, Nothing), Integer)
                        values = New Object
                        values = New Object(0) {}
                        values(0) = no_line - 1
                        If oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing) >= no_line Then
                            ' The source field is fetched by zero-based index and the destination
                            ' field by that field's Name, so field order may differ between the
                            ' two objects.
                            ofield = CType(oType.GetInterface("I" + pTypeObjSBO).GetMethod("Item").Invoke(pObjectSource, values), SAPbobsCOM.Field)
                            values = New Object
                            values = New Object(0) {}
                            values(0) = ofield.Name
                            Try
                                ofieldDst = CType(oType.GetInterface("I" + pTypeObjSBO).GetMethod("Item").Invoke(pObjectDest, values), SAPbobsCOM.Field)
                                ' The value comparison runs before the exclusion check, so an
                                ' excluded field is still read but never reported.
                                If ofieldDst.Value <> ofield.Value AndAlso Not exclusions.Contains(ofield.Name) Then
                                    If ofileLog IsNot Nothing Then
                                        compareresult = False
                                        ofileLog.WriteLine(ofield.Name & ";" & "'" & ofield.Value.ToString.Replace(vbCr, " ") & "';" & "'" & ofieldDst.Value.ToString.Replace(vbCr, " ") & "'")
                                    Else
                                        Return False
                                    End If
                                End If
                            Catch
                                ' A failed lookup by name is logged as a missing field but leaves
                                ' compareresult unchanged, so on its own it never makes the result
                                ' False. Without a writer it is ignored.
                                If ofileLog IsNot Nothing Then ofileLog.WriteLine(ofield.Name & ";" & "'" & ofield.Value.ToString.Replace(vbCr, " ") & "';Le Champ n'existe pas")
                            End Try
                        End If
                    Next
                End If

            End If

            Return compareresult

        Catch ex As Exception

            ' Errors that escape the per-property handlers set LastErrorNum to -1, LastErrorString
            ' to a message naming the object type, and LastErrorSource to the stack trace. The
            ' error is then logged under the type name and False is returned.
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la vérification de l'objet " + pTypeObjSBO + " : " + ex.Message
            LastErrorSource = ex.StackTrace
            If ofileLog IsNot Nothing Then ofileLog.WriteLine(pTypeObjSBO & ";;" & "Une exception s'est produite lors de la vérification de l'objet " + pTypeObjSBO + " : " + ex.Message & ex.StackTrace)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns the zero-based index of the first destination line whose compared properties all
    ''' equal those of the source's current line. It returns -1 when no line matches or the type has
    ''' no Count. The caller must already have positioned the source with SetCurrentLine. The
    ''' destination is left on the matched line, or on its last line when none matched.
    ''' </summary>
    Public Shared Function checkAllLines(ByRef pObjectSource As Object, ByRef pObjectDest As Object, ByVal pTypeObjSBO As String, ByVal exlusions As ArrayList) As Integer
        Dim oType As Type
        Dim oProp As System.Reflection.PropertyInfo
        Dim values As Object = New Object
        values = New Object(0) {}

        oType = Type.GetType("SAPbobsCOM." + pTypeObjSBO + ",Interop.SAPbobsCOM", False, True)
        ' A type without Count is not a collection, so there are no lines to search.
        If oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count") Is Nothing Then
            Return -1
        Else
            For no_line As Integer = 1 To CType(oType.GetInterface("I" + pTypeObjSBO).GetProperty("Count").GetValue(pObjectDest, Nothing), Integer)
                values(0) = no_line - 1
                Dim compareOK As Boolean = True
                oType.GetInterface("I" + pTypeObjSBO).GetMethod("SetCurrentLine").Invoke(pObjectDest, values)
                For Each oProp In oType.GetInterface("I" + pTypeObjSBO).GetProperties
                    ' Only writable properties whose type is outside SAPbobsCOM, or is a
                    ' SAPbobsCOM.Bo enum, take part. Sub-objects, other SAPbobsCOM enums and
                    ' excluded names are ignored. The non-short-circuit And evaluates every
                    ' operand.
                    If (Not oProp.PropertyType.ToString.StartsWith("SAPbobsCOM") OrElse oProp.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo")) And oProp.CanWrite And Not exlusions.Contains(oProp.Name) Then
                        ' A property that throws on read or comparison is treated as matching, so
                        ' a line can be chosen even when some properties could not be compared.
                        Try
                            If oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectDest, Nothing) <> oType.GetInterface("I" + pTypeObjSBO).GetProperty(oProp.Name).GetValue(pObjectSource, Nothing) Then
                                ' The remaining properties are still checked after a mismatch;
                                ' compareOK only ever goes from True to False.
                                compareOK = False
                            End If
                        Catch

                        End Try

                    End If
                Next

                If compareOK Then
                    ' The first match wins. Later identical lines are never considered, so two
                    ' source lines can map to the same destination line.
                    Return no_line - 1
                End If
            Next
        End If
        ' Reached when no destination line matched every compared property, or when the
        ' destination has no lines.
        Return -1
    End Function
#End Region
End Class
