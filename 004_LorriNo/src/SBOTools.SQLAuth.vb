Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets

Partial Public Class SBOTools

    ''' <summary>
    ''' Connexion ADO à la base de la société connectée : serveur, type de serveur et base de SBOcomp,
    ''' avec SQLLogin / SQLPassword (ou la connexion approuvée). Si l'ouverture échoue avec les
    ''' informations enregistrées, AskSqlCon les redemande (pré-remplies) puis les enregistre.
    ''' </summary>
    Public Shared Function GetADOcnx() As ADODB.Connection
        Dim lCnx As New ADODB.Connection

        ' The loop ends only when Open succeeds or an exception leaves it, so a wrong login can be
        ' retried any number of times while the user keeps confirming the dialog.
        Do
            Try
                If SBOcomp.UseTrusted Then
                    lCnx.ConnectionString = ADOTools.GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, "", "", True, SBOcomp.CompanyDB)
                Else
                    ' SQLLogin and SQLPassword are read through their properties on each pass, so
                    ' values saved after the dialog are read back from storage on the next
                    ' attempt.
                    lCnx.ConnectionString = ADOTools.GetConnectionStringFromParameters(SBOcomp.Server, SBOcomp.DbServerType, SQLLogin, SQLPassword, False, SBOcomp.CompanyDB)
                End If
                lCnx.Open()
                Return lCnx
            Catch ex As Exception
                ' En connexion approuvée, aucun login ne peut corriger l'erreur.
                If SBOcomp.UseTrusted Then Throw

                Dim litAskSqlCon As New AskSqlCon
                litAskSqlCon.Login = SQLLogin
                litAskSqlCon.Pass = SQLPassword
                If litAskSqlCon.ShowDialog() <> DialogResult.OK Then
                    Throw New Exception("Connexion SQL non définie : " & ex.Message)
                End If
                ' These assignments go through the property setters, which store the values
                ' according to SQLSaveMode before the loop tries again.
                SQLLogin = litAskSqlCon.Login
                SQLPassword = litAskSqlCon.Pass
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Mot de passe SQL, pendant de SQLLogin : même mode d'enregistrement (registre local, global,
    ''' colonne U_SQLPass de @IXVINOR_SBOTSQL), toujours stocké crypté.
    ''' </summary>
    Public Shared Property SQLPassword As String
        Get
            Dim sTmp As String

            ' Each case decrypts with the same key _K that the setter uses to encrypt, so values
            ' from all stores decrypt the same way.
            Select Case SQLSaveMode

                Case enSQLSaveMode.Global_Registre
                    Return StrDecrypt(GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing), _K)
                Case enSQLSaveMode.Local_Registre
                    Return StrDecrypt(LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", ""), _K)
                Case enSQLSaveMode.Database
                    ' No Code filter is applied here, while the setter always writes the row with
                    ' Code '1'.
                    Return StrDecrypt(GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL"""), _K)
                Case Else

                    ' The Case Else branch, which covers Auto, tries the local registry first,
                    ' then the global one, and then the database table. A stale local value
                    ' therefore hides newer values saved elsewhere.
                    sTmp = LocalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "")
                    If sTmp = "" Then sTmp = GlobalGetSetting(My.Application.Info.ProductName, "AuthSQL", "Password", "", Nothing)

                    ' The table is read only with a connected company. Without one, the empty
                    ' registry value is passed to StrDecrypt as it is.
                    If sTmp = "" AndAlso SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then

                        If Not InitIXVINOR_SBOTSQL() Then

                            Throw New Exception("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription())

                        End If

                        sTmp = GetSelect("SELECT ""U_SQLPass"" FROM ""@IXVINOR_SBOTSQL""")

                    End If

                    Return StrDecrypt(sTmp, _K)

            End Select

        End Get
        Set(value As String)
            ' The value is encrypted once before the branch, so every store holds the same
            ' encrypted text.
            Dim sCrypt As String = StrCrypt(value, _K)

            Select Case SQLSaveMode

                Case enSQLSaveMode.Global_Registre
                    GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", sCrypt, Nothing)
                Case enSQLSaveMode.Local_Registre
                    LocalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", sCrypt)
                ' Auto writes to the database only. Without a connected company, both Auto and
                ' Database fall back to the global registry.
                Case enSQLSaveMode.Database, enSQLSaveMode.Auto

                    If SBOcomp IsNot Nothing AndAlso SBOcomp.Connected Then

                        If Not InitIXVINOR_SBOTSQL() Then

                            ' Failing to create the table only warns, and the write below is still
                            ' attempted.
                            MsgBox("Echec de la création de la table IXVINOR_SBOTSQL : " & SBOcomp.GetLastErrorDescription(), MsgBoxStyle.Exclamation)

                        End If

                        ' Même ligne unique (Code '1') que SQLLogin, écrite par l'objet table utilisateur.
                        Dim oTable As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_SBOTSQL")
                        Dim iRet As Integer
                        ' Updating row '1' when it exists, and adding it otherwise, keeps a single
                        ' password row.
                        If oTable.GetByKey("1") Then
                            oTable.UserFields.Fields.Item("U_SQLPass").Value = sCrypt
                            iRet = oTable.Update()
                        Else
                            oTable.Code = "1"
                            oTable.Name = "1"
                            oTable.UserFields.Fields.Item("U_SQLPass").Value = sCrypt
                            iRet = oTable.Add()
                        End If
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oTable)
                        ' A nonzero return is a DI API failure. The setter only shows a message
                        ' and does not throw, so callers carry on with whatever value was stored
                        ' before.
                        If iRet <> 0 Then
                            MsgBox("Echec de l'enregistrement du mot de passe SQL : " & SBOcomp.GetLastErrorDescription(), MsgBoxStyle.Exclamation)
                        End If

                    Else

                        GlobalSaveSetting(My.Application.Info.ProductName, "AuthSQL", "Password", sCrypt, Nothing)

                    End If
            End Select

        End Set
    End Property

End Class
