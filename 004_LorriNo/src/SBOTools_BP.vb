Imports System.Collections.Generic
Imports SAPbobsCOM
Imports System.IO


Partial Public Class SBOTools


#Region "Business partners copy"

    ''' <summary>
    ''' Met à jour un tier en le recopiant a partir d'un autre tier ( usage principal annulation d'association ). Recopier les zones du partenaire lié à l'intérieur de la gestion des zones associées
    ''' </summary>
    ''' <param name="pBP1">Business partners source</param>
    ''' <param name="pBP2">Business partners destination</param>
    ''' <param name="linkedObjectListSource">list of links to objects in source array (linkedObject.code = prefix + objectname + code</param>
    ''' <param name="linkedObjectListDest">list of links to objects in destination array(linkedObject.code = prefix + objectname + code</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdateBusinessPartner_Sequential(ByRef pBP1 As BusinessPartners, ByRef pBP2 As BusinessPartners, Optional ByRef exclusions As ArrayList = Nothing, Optional ByRef ofileLog As StreamWriter = Nothing, Optional linkedObjectListSource As Hashtable = Nothing, Optional linkedObjectListDest As Hashtable = Nothing)

        Try

            Dim objSource As New Object
            Dim objDest As Object

            Dim objTypeBP1 As System.Type
            Dim propBP1 As System.Reflection.PropertyInfo

            Dim strBP As String = "BusinessPartners"
            ' The card code is captured before any update, so every reload uses the same key.
            Dim cardCodeDest As String = pBP2.CardCode
            Dim cardCodeSrc As String = pBP1.CardCode


            Dim dtDebut As Date
            Dim dtFin As Date

            dtDebut = Now
            dtFin = Now

            Dim exclusionsSubBP As New ArrayList

            If exclusions IsNot Nothing Then
                exclusionsSubBP = New ArrayList(exclusions)
            End If

            'Forcage du Type de partenaire de la cible
            LastErrorSource = "UpdateBusinessPartner_Sequential"

            ' The type is saved before any sub-object, so every later update runs with the
            ' source's type.
            If pBP1.CardType <> pBP2.CardType Then

                pBP2.CardType = pBP1.CardType

                If pBP2.Update <> 0 Then
                    LastErrorNum = -1
                    LastErrorString = "Echec de la mise à jour du type du partenaire"
                    Exit Sub
                End If

                'Apres un update il faut un GetByKey
                If pBP2.GetByKey(cardCodeDest) = False Then
                    LastErrorNum = -1
                    LastErrorString = "Echec de la recherche du partenaire " & cardCodeDest
                    Exit Sub
                End If
            End If


            dtFin = Now

            ' With throwOnError False this returns Nothing if the interop type is not found. The
            ' next line then throws, and the outer handler records the error.
            objTypeBP1 = Type.GetType("SAPbobsCOM." & strBP & ",Interop.SAPbobsCOM", False, True)

            'Pour chaque sous-objet dans l'objet source. (sauf Accounts - Browser - )

            For Each propBP1 In objTypeBP1.GetInterface("I" + strBP).GetProperties()

                'Mise à jour des sous objets ( Contacts, Addresses, ... ) sans le browser
                If propBP1.PropertyType.ToString.StartsWith("SAPbobsCOM") AndAlso _
                   Not propBP1.PropertyType.ToString.StartsWith("SAPbobsCOM.Bo") AndAlso _
                   Not propBP1.PropertyType.ToString.EndsWith("Enum") AndAlso _
                   (exclusions Is Nothing OrElse Not exclusions.Contains(propBP1.Name)) And propBP1.Name <> "Browser" And propBP1.Name <> "BPBankAccounts" And propBP1.Name <> "UserFields" Then

                    ' This is reset for each sub-object, so the check after the copy only reacts
                    ' to errors raised during this iteration.
                    LastErrorNum = 0


                    ' Exceptions in this block are recorded in LastErrorNum. Only a non-zero
                    ' LastErrorNum stops the loop.
                    Try

                        ' Each processed sub-object is added here so the final main-field copy
                        ' skips it.
                        exclusionsSubBP.Add(propBP1.Name)

                        'On boucle sur chaque source (pBP1 -> pBO2 )

                        objSource = objTypeBP1.GetInterface("I" + strBP).GetProperty(propBP1.Name).GetValue(pBP1, Nothing)

                        'Pour update
                        objDest = objTypeBP1.GetInterface("I" + strBP).GetProperty(propBP1.Name).GetValue(pBP2, Nothing)

                        UpdateSboObjectFromAnother(objSource, objDest, propBP1.PropertyType.ToString.Substring("SAPbobsCOM.".Length), exclusions, ofileLog, False, linkedObjectListSource, linkedObjectListDest)


                        'Traitement specifique avant update du BP2 

                        '************* ContactEmployee **************

                        Select Case propBP1.Name
                            Case "ContactEmployees"

                                'Le nom président doit être recopié
                                pBP2.ContactPerson = pBP1.ContactPerson

                                'Pb comptage contacts
                                pBP1.ContactEmployees.SetCurrentLine(0)

                                ' Extra destination contacts are trimmed only when the company's
                                ' Version is above 800200.
                                If (pBP1.ContactEmployees.Count < pBP2.ContactEmployees.Count Or pBP1.ContactEmployees.Name = "") And SBOcomp.Version > 800200 Then

                                    Dim intIt As Integer = pBP1.ContactEmployees.Count - 1

                                    ' intIt stays fixed, so this deletes the last destination line
                                    ' until the destination has as many lines as the source. For
                                    ' example, 2 source contacts and 5 destination contacts give
                                    ' intIt = 1, and three lines are deleted.
                                    While intIt <> pBP2.ContactEmployees.Count - 1
                                        pBP2.ContactEmployees.SetCurrentLine(pBP2.ContactEmployees.Count - 1)
                                        pBP2.ContactEmployees.Delete()
                                    End While
                                End If

                                pBP1.ContactEmployees.SetCurrentLine(0)
                                ' An empty name on the source's first line means the source has no
                                ' real contacts, so the destination's first line is removed too.
                                If pBP1.ContactEmployees.Name = "" Then
                                    pBP2.ContactEmployees.SetCurrentLine(0)
                                    pBP2.ContactEmployees.Delete()
                                End If


                            Case "Addresses"

                                'V20
                                'Gestion principale des adresses par défaut dans le 
                                pBP2.ShipToDefault = pBP1.ShipToDefault
                                pBP2.BilltoDefault = pBP1.BilltoDefault


                                'Pb comptage adresses
                                pBP1.Addresses.SetCurrentLine(0)

                                ' Extra destination addresses are trimmed only when the company's
                                ' Version is above 800200.
                                If (pBP1.Addresses.Count < pBP2.Addresses.Count Or pBP1.Addresses.AddressName = "") And SBOcomp.Version > 800200 Then

                                    Dim intIt As Integer = pBP1.Addresses.Count - 1

                                    While intIt <> pBP2.Addresses.Count - 1
                                        pBP2.Addresses.SetCurrentLine(pBP2.Addresses.Count - 1)
                                        pBP2.Addresses.Delete()
                                    End While
                                End If

                                pBP1.Addresses.SetCurrentLine(0)
                                ' An empty address name on the source's first line means the
                                ' source has no real addresses, so the destination's first address
                                ' is removed too.
                                If pBP1.Addresses.AddressName = "" Then
                                    pBP2.Addresses.SetCurrentLine(0)
                                    pBP2.Addresses.Delete()
                                End If

                            Case "BPPaymentMethods"
                                pBP2.PeymentMethodCode = pBP1.PeymentMethodCode
                                pBP2.PaymentBlock = pBP1.PaymentBlock
                                pBP2.PaymentBlockDescription = pBP1.PaymentBlockDescription

                        End Select


                    Catch exc As Exception
                        LastErrorNum = -1
                        LastErrorString = "Une exception s'est produite lors de la copie du sous objet " & propBP1.Name & " : " & exc.Message

                    End Try


                    If LastErrorNum <> 0 Then
                        Exit Sub
                    End If

                    'Appel à Clean car declenche Event. si BP Interne
                    CleanBP(pBP2)

                    dtFin = Now

                    ' Each sub-object is saved on its own. A failure stops the method and names
                    ' the sub-object, and earlier sub-objects stay saved.
                    If pBP2.Update <> 0 Then

                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet " & propBP1.PropertyType.ToString.Substring("SAPbobsCOM.".Length)
                        Exit Sub
                    End If

                    dtFin = Now
                    If pBP2.GetByKey(cardCodeDest) = False Then

                        LastErrorNum = -1
                        LastErrorString = "Echec de la recherche du partenaire " & cardCodeDest
                        Exit Sub
                    End If

                    dtFin = Now

                End If

            Next


            'Traitement specifique des comptes bancaires à la fin ...

            'On traitera les coordonnees bancaires du partagé (le ou les comtpes bancaires specifiwue partirt au partenaire lié lors que l'on a créé un partenaire lié)
            If exclusions Is Nothing OrElse Not exclusions.Contains("BPBankAccounts") Then

                ' This runs once per source bank account. With no source accounts, neither the
                ' accounts nor the default bank fields are copied.
                For nbLigcpt As Integer = 1 To pBP1.BPBankAccounts.Count

                    objSource = pBP1.BPBankAccounts
                    objDest = pBP2.BPBankAccounts

                    UpdateSboObjectFromAnother(objSource, objDest, "BPBankAccounts", exclusions, ofileLog, True, linkedObjectListSource, linkedObjectListDest)


                    'Traitement spécifique pour porter les données bancaires spécifiques jusqu'au partagé
                    pBP2.DefaultBankCode = pBP2.BPBankAccounts.BankCode
                    ' The account is tied to the destination card code, not the source's.
                    pBP2.BPBankAccounts.BPCode = pBP2.CardCode
                    pBP2.DefaultBranch = pBP2.BPBankAccounts.Branch
                    pBP2.BankCountry = pBP2.BPBankAccounts.Country
                    pBP2.DefaultAccount = pBP2.BPBankAccounts.AccountNo

                    CleanBP(pBP2)

                    If pBP2.Update <> 0 Then

                        LastErrorNum = -1
                        LastErrorString = "Echec de la mise à jour du sous objet BPBankAccounts"
                        Exit Sub
                    End If


                    If pBP2.GetByKey(cardCodeDest) = False Then
                        LastErrorNum = -1
                        LastErrorString = "Echec de la recherche du partenaire " & cardCodeDest
                        Exit Sub
                    End If

                    dtFin = Now

                Next
            End If

            'Recopie de l'objet principal uniquement  BusinessPartner
            exclusionsSubBP.Insert(0, "BPBankAccounts")
            ' The main fields are copied last, with all handled sub-objects excluded, so only
            ' top-level fields are written here.
            UpdateSboObjectFromAnother(pBP1, pBP2, strBP, exclusionsSubBP, ofileLog, False, linkedObjectListSource, linkedObjectListDest)

            CleanBP(pBP2)
            If pBP2.Update() <> 0 Then
                LastErrorNum = -1
                LastErrorString = "Echec de la mise à jour des membres de " & pBP2.CardCode
            End If


        Catch ex As Exception
            LastErrorNum = -1
            LastErrorString = "Une exception s'est produite lors de la copie : " & ex.Message
            LastErrorSource = ex.StackTrace
        End Try

    End Sub

#End Region

End Class
