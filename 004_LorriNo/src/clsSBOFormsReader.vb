Imports System.Xml
''' <summary>
''' Class qui lit une table de donnée de SBO
''' </summary>
''' <remarks></remarks>
Public Class clsSBOFormsReader

    ''' <summary>
    ''' Maps each row index, from 0, to a Hashtable of column name to typed value.
    ''' </summary>
    Private SAV_DataTable As Hashtable

    ''' <summary>
    ''' Retourne la valeur lue dans la ligne et la colonne de DataTable donnée
    ''' </summary>
    ''' <value>valeur lue de la cellule demandée</value>
    ''' <returns>object value</returns>
    ''' <remarks>Si on depasse les bornes ou ecrit, ne fais rien et retourne null</remarks>
    Default Public Property DataTable_Value(ByVal Row As Integer, ByVal Field As String) As Object
        Get
            ' ReadDataTable must run first. A missing row or field gives Nothing instead of an
            ' error.
            If SAV_DataTable.ContainsKey(Row) Then

                Dim myTable As Hashtable = SAV_DataTable.Item(Row)
                If myTable.ContainsKey(Field) Then
                    Return myTable.Item(Field)
                Else
                    Return Nothing
                End If

            Else
                Return Nothing
            End If

        End Get
        Set(ByVal Value As Object)

            ' A row that was never loaded is ignored. A field the row lacks is added to it.
            If SAV_DataTable.ContainsKey(Row) Then
                Dim myTable As Hashtable = SAV_DataTable.Item(Row)
                If myTable.ContainsKey(Field) Then
                    myTable.Remove(Field)
                End If
                myTable.Add(Field, Value)
            End If
        End Set

    End Property

    ''' <summary>
    ''' indique combien de ligne a été lu.
    ''' </summary>
    ''' <value></value>
    ''' <returns>Nombre de ligne lue</returns>
    ''' <remarks>Partant de zéro</remarks>
    Public ReadOnly Property DataTable_Count() As Integer
        Get
            ' Rows are keyed 0 to Count-1 with no gaps, so Count is also the next free index.
            Return SAV_DataTable.Count
        End Get
    End Property

    ''' <summary>
    ''' Lit une data table de SBO et met en mémoire son contenu.
    ''' </summary>
    ''' <param name="pDataTable">Référence vers la data table à lire</param>
    ''' <remarks>Pour des raison de perstence de la DataTable vers SBO, les data table de type alpha peuvent être tronqués  
    ''' à 254 caractere. il faut donc préférer les memo field (254+ caractere) pour recevoir les données.
    ''' Utiliser la propriété access pour la mise à jour des champs.
    ''' Si les colonne sont de type alpha, est considéré comme vide les espace et numérique à 0
    ''' Si les colonne sont de type Numérique , est considéré comme vide les zéro.
    ''' </remarks>
    Public Sub ReadDataTable(ByRef pDataTable As SAPbouiCOM.DataTable)

        ' Each read drops the rows kept from an earlier read.
        SAV_DataTable = New Hashtable()

        SBOTools.SBOcomp.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode
        Dim d_debut As DateTime = Now

        Dim xmlDoc As New XmlDocument
        xmlDoc.InnerXml = IXVINOR_ClassLib.Objets.StrCleanInnerXML(pDataTable.SerializeAsXML(SAPbouiCOM.BoDataTableXmlSelect.dxs_DataOnly), False)

        Dim d_Fin As DateTime = Now

        Dim i_Row As Integer = 0

        Dim H_ColType As New Hashtable
        For i_Col As Integer = 0 To pDataTable.Columns.Count - 1
            Dim col As SAPbouiCOM.DataColumn = pDataTable.Columns.Item(i_Col)
            Select Case col.Type
                Case SAPbouiCOM.BoFieldsType.ft_Date
                    H_ColType.Add(col.Name, "Date")
                ' Undefined columns are kept as text. Every other non-date type is read as a
                ' number.
                Case SAPbouiCOM.BoFieldsType.ft_Text, SAPbouiCOM.BoFieldsType.ft_NotDefined, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric
                    H_ColType.Add(col.Name, "Alpha")
                Case Else
                    H_ColType.Add(col.Name, "Num")
            End Select
        Next


        d_Fin = Now
        Dim oDI As SAPbobsCOM.SBObob = SBOTools.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

        i_Row = 0
        For Each node As XmlNode In xmlDoc.SelectNodes("//DataTable/Rows/Row/Cells")
            Dim H_Row As New Hashtable

            For Each cell As XmlNode In node.ChildNodes

                Dim colname As String = ""
                Dim Value As String = ""
                ' The value is the last child that is not ColumnUid.
                For Each n As XmlNode In cell.ChildNodes
                    If n.Name = "ColumnUid" Then
                        colname = n.InnerText
                    Else
                        Value = n.InnerText
                    End If
                Next

                ' A column absent from H_ColType falls to Case Else and is kept as text.
                Select Case H_ColType.Item(colname)
                    Case "Date"
                        Try
                            H_Row.Add(colname, SBOTools.DStr2Date(Value))
                        Catch ex As Exception
                            ' A date that cannot be parsed becomes Date.MinValue, so the rest of
                            ' the read goes on.
                            H_Row.Add(colname, Date.MinValue)
                        End Try
                    Case "Num"
                        ' Val returns a Double from the leading digits: "" gives 0 and "12abc"
                        ' gives 12.
                        H_Row.Add(colname, Val(Value))
                    Case Else
                        H_Row.Add(colname, Value)
                End Select


            Next

            SAV_DataTable.Add(i_Row, H_Row)

            i_Row += 1

        Next

        Dim d_Fin2 As DateTime = Now

    End Sub

    Public Function DataTable_DupliqueRow(ByVal row As Integer) As Integer
        If SAV_DataTable.ContainsKey(row) Then
            Dim ht As New Hashtable
            For Each o In SAV_DataTable.Item(row).Keys
                ht.Add(o, SAV_DataTable.Item(row).Item(o))
            Next
            Dim i As Integer = DataTable_Count
            ' The copy goes after the last row. Its values are shared with the source, not cloned.
            SAV_DataTable.Add(i, ht)

            Return i
        Else
            ' -1 means the row was never loaded.
            Return -1
        End If
    End Function

End Class
