' Orders TreeView nodes by the first letter of Name, then by Text, giving the group order P, any
' other letter or empty, E, F, T. Inside a group, String.Compare on Text decides, so the order
' follows the current culture.
Imports System.Collections

Public Class MyTreeViewNodeSorter
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
        Implements IComparer.Compare


        ' Both casts throw InvalidCastException if the sorter is given anything other than
        ' TreeNode objects.
        Dim tx As TreeNode = CType(x, TreeNode)
        Dim ty As TreeNode = CType(y, TreeNode)
        ' Only the first character counts. An empty Name or any other letter falls to Case Else,
        ' sorts after P and before E, F and T, and compares by Text with its own kind.
        Select Case Microsoft.VisualBasic.Left(tx.Name, 1)
            Case "T"
                If Microsoft.VisualBasic.Left(ty.Name, 1) = "T" Then
                    Compare = String.Compare(tx.Text, ty.Text)
                Else
                    ' A T node goes after every other kind, and each other branch returns -1
                    ' against T, so both directions of a comparison agree.
                    Compare = 1
                End If
            Case "P"
                If Microsoft.VisualBasic.Left(ty.Name, 1) = "P" Then
                    Compare = String.Compare(tx.Text, ty.Text)
                Else
                    Compare = -1
                End If
            Case "F"
                If Microsoft.VisualBasic.Left(ty.Name, 1) = "F" Then
                    Compare = String.Compare(tx.Text, ty.Text)
                ElseIf Microsoft.VisualBasic.Left(ty.Name, 1) = "T" Then
                    Compare = -1
                Else
                    Compare = 1
                End If
            Case "E"
                If Microsoft.VisualBasic.Left(ty.Name, 1) = "E" Then
                    Compare = String.Compare(tx.Text, ty.Text)
                ElseIf Microsoft.VisualBasic.Left(ty.Name, 1) = "T" OrElse Microsoft.VisualBasic.Left(ty.Name, 1) = "F" Then
                    Compare = -1
                Else
                    Compare = 1
                End If
            Case Else
                Select Case Microsoft.VisualBasic.Left(ty.Name, 1)
                    Case "P"
                        Compare = 1
                    Case "T", "F", "E"
                        Compare = -1
                    Case Else
                        Compare = String.Compare(tx.Text, ty.Text)
                End Select
        End Select

    End Function 'Compare

End Class 'treeViewNodeSorter
