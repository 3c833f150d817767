' Lets the user link freight expense codes to countries by writing rows to the "@OPT1_ECOTAXEP"
' table through the connection passed to the constructor. On load and on refresh, two checked list
' boxes are filled from OEXD (only rows whose U_OPT1_EcoTypeCalc is not '-') and from OCRY.
' Dictionaries map each displayed label back to its code, and ApplyInBDD depends on them when it
' looks up the checked labels. Apply walks every checked freight and country pair: it inserts a
' row when none exists, leaves a single existing row alone, and raises an error shown in a message
' box when the pair has more than one row.
Imports IXVINOR_ClassLib

Public Class frmEcotaxeFretApplicationCountry

#Region "Properties"
    Private cnADO As ADODB.Connection = Nothing
    ''' <summary>
    ''' Maps each freight display name to its expense code; Add throws if two OEXD rows return the
    ''' same name.
    ''' </summary>
    Private dicFret As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Keys are the "Name - Code" labels shown in clbPays and values are the bare country codes.
    ''' </summary>
    Private dicCountry As New Dictionary(Of String, String)
#End Region

#Region "New"
    Public Sub New(ByRef pCnADO As ADODB.Connection)

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        Me.cnADO = pCnADO
    End Sub
#End Region

#Region "Form"
    Private Sub frmFretApplicationCountry_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadFretsSAPInCLB()

        LoadCountrySAPInCLB()
    End Sub
#End Region

#Region "LOAD"
    Private Sub LoadFretsSAPInCLB()
        ' The list and its dictionary are cleared together so that a refresh does not fail with a
        ' duplicate key on Add.
        clbFretsSAP.Items.Clear()
        dicFret.Clear()

        Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT ""ExpnsCode"", ""ExpnsName"" FROM OEXD WHERE ""U_OPT1_EcoTypeCalc"" <> '-' ORDER BY ""ExpnsName""", cnADO, "")
        For Each row As DataRow In dt.Rows
            dicFret.Add(row.Item("ExpnsName"), row.Item("ExpnsCode"))
            clbFretsSAP.Items.Add(row.Item("ExpnsName"), False)
        Next
    End Sub

    Private Sub LoadCountrySAPInCLB()
        clbPays.Items.Clear()
        dicCountry.Clear()

        Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT ""Code"", ""Name"" FROM OCRY ORDER BY ""Name""", cnADO, "")
        For Each Row As DataRow In dt.Rows
            ' The label appends the code to the name, so "Name - XX" maps to "XX" and two
            ' countries sharing a name still get distinct keys.
            dicCountry.Add(Row.Item("Name") + " - " + Row.Item("Code"), Row.Item("Code"))
            clbPays.Items.Add(Row.Item("Name") + " - " + Row.Item("Code"), False)
        Next

    End Sub

    Private Sub RafraîchirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RafraîchirToolStripMenuItem.Click
        LoadFretsSAPInCLB()

        LoadCountrySAPInCLB()
    End Sub
#End Region

#Region "Apply"
    Private Sub bApply_Click(sender As Object, e As EventArgs) Handles bApply.Click
        Try
            ApplyInBDD()

            ' Reached only when every pair was processed; if an exception stops the loop, rows
            ' inserted for earlier pairs stay in the table.
            MsgBox("Les pays ont été appliqués pour les frets SAP.", MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Application des pays dans les frets SAP")
        End Try
    End Sub

    Private Sub ApplyInBDD()
        For Each Fret As String In clbFretsSAP.CheckedItems
            For Each Country As String In clbPays.CheckedItems
                ' The number of existing rows for this freight and country pair decides the
                ' branch: 0 inserts, 1 keeps the row, and more raises an error.
                Select Case ADOTools.QueryToDataTable("SELECT * FROM ""@OPT1_ECOTAXEP"" WHERE ""U_FretSAP"" = " + dicFret.Item(Fret).ToString() + " AND ""U_Pays"" = '" + Objets.StrClean(dicCountry.Item(Country), False) + "'", cnADO, "").Rows.Count
                    Case 0
                        ' The new Code is the highest Code cast to integer plus one, for example
                        ' 41 gives "42" for both Code and Name; on an empty table MAX returns
                        ' DBNull, maxconfig stays 0 and the first row gets "1".
                        Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT MAX(CAST(""Code"" AS INTEGER)) FROM ""@OPT1_ECOTAXEP""", cnADO, "")

                        Dim maxconfig As Integer = 0
                        If dt.Rows.Count = 1 AndAlso dt.Rows(0).Item(0) IsNot DBNull.Value Then maxconfig = CInt(dt.Rows(0).Item(0))

                        cnADO.Execute("INSERT INTO ""@OPT1_ECOTAXEP""(""Code"", ""Name"", ""U_FretSAP"", ""U_Pays"") VALUES('" + (maxconfig + 1).ToString() + "', '" + (maxconfig + 1).ToString() + "', " + dicFret.Item(Fret).ToString() + ", '" + Objets.StrClean(dicCountry.Item(Country), False) + "')")
                    ' The pair is already applied once, so nothing is written.
                    Case 1
                    Case Else
                        ' Throwing here skips all remaining pairs and reaches the message box in
                        ' bApply_Click.
                        Throw New Exception("ERREUR : Il doit y avoir qu'une seule application du pays """ + Country + """ sur le fret """ + Fret + """")
                End Select
            Next
        Next
    End Sub
#End Region
End Class
