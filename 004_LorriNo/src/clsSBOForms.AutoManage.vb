Partial Public Class clsSBOForms
	Partial Public Class clsAutoManage
		''' <summary>
		''' Sans nom d'élément donné, KeyField_ItemName devient l'élément du formulaire lié à la source
		''' de données KeyField (celui que Load verrouille sur l'enregistrement chargé).
		''' </summary>
		Private Sub CheckKeyField_ItemName()
			If KeyField_ItemName <> "" Then Exit Sub
			Dim oItems As SAPbouiCOM.Items = MyForm.SBOForm.Items
			For i As Integer = 0 To oItems.Count - 1
				Try
					' Liaison lue en late binding : seuls les éléments liables ont un DataBind.
					If oItems.Item(i).Specific.DataBind.Alias = KeyField Then
						KeyField_ItemName = oItems.Item(i).UniqueID
						Exit For
					End If
				Catch ex As Exception
					' Élément sans liaison (texte, bouton...) : ce n'est pas la clé.
				End Try
			Next
		End Sub
	End Class
End Class
