Imports System.Data.Odbc
Imports System.Web.SessionState
Imports SAPbobsCOM
Imports System.IO
Imports System.xml
Imports IXVINOR_ClassLib


Partial Public Class SBOTools



    Partial Public Class DI

        Partial Public Class UserFields
            ''' <summary>
            ''' Deletes one user-defined field identified by table and alias. The numeric FieldID
            ''' that GetByKey needs is first read from CUFD through GetSelect and converted with
            ''' CInt. Single quotes in both arguments are doubled so they stay inside the SQL string
            ''' literals.
            ''' </summary>
            Public Shared Sub Remove(ByVal pTableID As String, ByVal pZUName As String)
                Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
                oUserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
                'RECUPERE LA ZU
                If Not oUserFieldsMD.GetByKey(pTableID, CInt(GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '" & Replace(pTableID, "'", "''") & "' AND ""AliasID"" = '" & Replace(pZUName, "'", "''") & "'"))) Then
                    ' The COM reference is released on every exit path, including before each
                    ' Throw.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
                    Throw New Exception("La ZU " & pTableID & ".U_" & pZUName & " n'est pas accessible pour sa suppression")
                End If
                'SUPPRESSION DE LA ZU
                If oUserFieldsMD.Remove() <> 0 Then

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
                    ' Remove returns a non-zero code on failure, and the company's last error text
                    ' is appended to the message.
                    Throw New Exception("Erreur lors de la suppression de la ZU " & pTableID & ".U_" & pZUName & " avec le message suivant : " & SBOcomp.GetLastErrorDescription)
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
            End Sub
            ''' <summary>
            ''' Appends a value/description pair to a field's list of valid values. It returns True
            ''' when the pair was added and saved, and False when the value already existed. It
            ''' throws when the field cannot be found or the update fails. Unlike Remove, the lookup
            ''' query escapes its arguments through Objets.StrClean.
            ''' </summary>
            Public Shared Function AddValidValue(ByVal pTableID As String, ByVal pZUName As String, ByVal pValidValue As String, ByVal pDescription As String) As Boolean
                Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD
                Dim oValidValues As SAPbobsCOM.ValidValuesMD
                Dim ValidValuePresent As Boolean
                oUserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
                'RECUPERE LA ZU
                If Not oUserFieldsMD.GetByKey(pTableID, CInt(GetSelect("SELECT ""FieldID"" FROM ""CUFD"" WHERE ""TableID"" = '" & Objets.StrClean(pTableID, False) & "' AND ""AliasID"" = '" & Objets.StrClean(pZUName, False) & "'"))) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
                    Throw New Exception("La ZU " & pTableID & ".U_" & pZUName & " n'est pas accessible pour l'ajout d'une ValidValue")
                End If
                'RECUPERE LA VALID VALUES
                ValidValuePresent = False
                oValidValues = oUserFieldsMD.ValidValues
                ' Linear scan of the existing lines. The comparison is on Value only, so an
                ' existing value with a different description still counts as present and nothing
                ' is changed.
                For i As Integer = 0 To oValidValues.Count - 1
                    oValidValues.SetCurrentLine(i)
                    If oValidValues.Value = pValidValue Then
                        ValidValuePresent = True : Exit For
                    End If
                Next
                If Not ValidValuePresent Then
                    'AJOUT DE LA ValidValue
                    oValidValues.Add()
                    oValidValues.Value = pValidValue
                    oValidValues.Description = pDescription
                    ' Nothing is written until Update. A non-zero return releases the object and
                    ' throws, so the MsgBox and the True return are reached only after a
                    ' successful save.
                    If oUserFieldsMD.Update <> 0 Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing : Throw New Exception("L'élément '" & pValidValue & "' n'a pas pu être ajouté dans la ZU " & pTableID & ".U_" & pZUName)
                    'FIN DE L'AJOUT D'UNE Valid Values
                    MsgBox("Ajout dans la ZU " & pTableID & ".U_" & pZUName & " de l'élément '" & pValidValue & "'", MsgBoxStyle.Information)
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
                    Return True
                End If
                oValidValues = Nothing
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD) : oUserFieldsMD = Nothing
                Return False
            End Function
            ''' <summary>
            ''' Returns every valid value of a field as a Hashtable keyed by FldValue, with Descr as
            ''' the value, read straight from CUFD joined to UFD1 on table and field ID. An unknown
            ''' table or alias yields no rows and so an empty table.
            ''' </summary>
            Public Shared Function GetValidValues(ByVal pTableID As String, ByVal pZUName As String) As Hashtable
                Dim oRecordSet As SAPbobsCOM.Recordset
                Using dimanager As New BusinessObjectManager(Nothing)
                    oRecordSet = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' The LEFT JOIN keeps the CUFD row even when UFD1 has no matching line, so a
                    ' field without valid values still returns one row whose UFD1 columns are null
                    ' in the database.
                    oRecordSet.DoQuery("SELECT T2.""FldValue"" ,T2.""Descr"" FROM CUFD T1 LEFT JOIN UFD1 T2 ON T1.""TableID""=T2.""TableID"" AND T1.""FieldID""=T2.""FieldID"" WHERE T1.""TableID""='" & Objets.StrClean(pTableID, False) & "' AND T1.""AliasID""='" & Objets.StrClean(pZUName, False) & "'")
                    Dim Values As New Hashtable
                    Do Until oRecordSet.EoF
                        ' Hashtable.Add throws on a repeated key, so the loop relies on each
                        ' FldValue appearing only once for the field.
                        Values.Add(oRecordSet.Fields.Item(0).Value, oRecordSet.Fields.Item(1).Value)
                        oRecordSet.MoveNext()
                    Loop
                    Return Values
                End Using
            End Function
        End Class

        ''' <summary>
        ''' Holds a two-way mapping between DI object names and database table names, and between DI
        ''' property names and database field names. The mapping is loaded from and saved to an XML
        ''' file.
        ''' </summary>
        Public Class DIPropertyDBFieldNameMapping

            ''' <summary>
            ''' The four tables form two inverse pairs. LoadFile fills all four, while SaveFile
            ''' writes only htDIObject_TableName and htDIObjectProperty_FieldName, because LoadFile
            ''' rebuilds the other two from the same elements.
            ''' </summary>
            Public htDIObject_TableName As New Hashtable 'Clé=DIObjectName, Valeur=TableName
            Public htTableName_DIObject As New Hashtable 'Clé=TableName, Valeur=DIObjectName
            ''' <summary>
            ''' Keys combine object and property with a dot, for example "Orders.CardCode".
            ''' htTableNameFieldName_DIProperty uses the table name in the same way, such as
            ''' "ORDR.CardCode".
            ''' </summary>
            Public htDIObjectProperty_FieldName As New Hashtable 'Clé="DIObjectName.DIObjectPropertyName", Valeur=DBFieldName
            Public htTableNameFieldName_DIProperty As New Hashtable 'Clé="DBTableName.DBFieldName",Valeur=DIObjectPropertyName


            ''' <summary>
            ''' An empty file name leaves all four tables empty, so they can be filled by hand or by
            ''' a later LoadFile call.
            ''' </summary>
            Public Sub New(Optional ByVal pFileName As String = "")
                If pFileName <> "" Then LoadFile(pFileName)
            End Sub

            ''' <summary>
            ''' Reads a mapping file and merges it into the tables. Files ending in .o1dimap are
            ''' decrypted and decompressed with GzFileToStr and passed through
            ''' Objets.StrCleanInnerXML before parsing. Any other name is parsed as plain XML, and
            ''' the extension test is case-sensitive.
            ''' </summary>
            Public Sub LoadFile(ByVal pFileName As String)
                Dim oXmlDoc As New XmlDocument
                If pFileName.EndsWith(".o1dimap") Then
                    oXmlDoc.LoadXml(Objets.StrCleanInnerXML(GzFileToStr(pFileName, _K), False))
                Else
                    oXmlDoc.Load(pFileName)
                End If

                Dim DIObjectName As String
                Dim DIObjectTableName As String
                Dim DIObjectPropertyName As String
                Dim DIObjectPropertyAliasFieldname As String

                ' Each child of the root Objects element is one DI object: its element name is the
                ' object name and its Table attribute is the table. A missing Table attribute,
                ' Name attribute or Alias child makes the Value or InnerText access throw a
                ' NullReferenceException.
                For Each oXmlNodeDIObject As XmlNode In oXmlDoc.SelectSingleNode("/Objects").ChildNodes
                    DIObjectName = oXmlNodeDIObject.Name
                    DIObjectTableName = oXmlNodeDIObject.Attributes("Table").Value 'Récupère le nom de la table correspondant à l'objet
                    ' Every Add is guarded by ContainsKey. On duplicate keys, whether within one
                    ' file or across several LoadFile calls, the first value wins and later ones
                    ' are silently ignored.
                    If Not htDIObject_TableName.ContainsKey(DIObjectName) Then htDIObject_TableName.Add(DIObjectName, DIObjectTableName)
                    If Not htTableName_DIObject.ContainsKey(DIObjectTableName) Then htTableName_DIObject.Add(DIObjectTableName, DIObjectName)
                    'Recupération du fieldname de chaque Property de l'objet
                    For Each oXmlNodePropertyMapping As XmlNode In oXmlNodeDIObject.SelectNodes("Property")
                        DIObjectPropertyName = oXmlNodePropertyMapping.Attributes("Name").Value
                        DIObjectPropertyAliasFieldname = oXmlNodePropertyMapping.SelectSingleNode("Alias").InnerText
                        ' Example: <Orders Table="ORDR"><Property
                        ' Name="CardCode"><Alias>CardCode</Alias></Property></Orders> yields
                        ' "Orders.CardCode" -> "CardCode" here, and "ORDR.CardCode" -> "CardCode"
                        ' in the reverse table below.
                        If Not htDIObjectProperty_FieldName.ContainsKey(DIObjectName & "." & DIObjectPropertyName) Then htDIObjectProperty_FieldName.Add(DIObjectName & "." & DIObjectPropertyName, DIObjectPropertyAliasFieldname)

                        If Not htTableNameFieldName_DIProperty.ContainsKey(DIObjectTableName & "." & DIObjectPropertyAliasFieldname) Then htTableNameFieldName_DIProperty.Add(DIObjectTableName & "." & DIObjectPropertyAliasFieldname, DIObjectPropertyName)

                    Next
                Next
            End Sub

            ''' <summary>
            ''' Rebuilds, from the forward tables, the XML layout that LoadFile reads. The result is
            ''' written compressed and encrypted for .o1dimap names, and as plain XML otherwise.
            ''' </summary>
            Public Sub SaveFile(ByVal pFileName As String)
                Dim oXmlDoc As New XmlDocument
                oXmlDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-16""?><Objects></Objects>")
                Dim oNodeDIObject As XmlNode
                Dim oAttributeTable As XmlAttribute
                Dim Propname As String
                Dim FieldName As String
                Dim oNode As XmlNode
                Dim oNodeSub As XmlNode

                ' Element names come straight from the object names, so CreateNode throws if an
                ' object name is not a valid XML element name.
                For Each DIObj As String In htDIObject_TableName.Keys
                    oNodeDIObject = oXmlDoc.CreateNode(XmlNodeType.Element, DIObj, "")
                    oAttributeTable = oXmlDoc.CreateAttribute("Table")
                    oAttributeTable.Value = htDIObject_TableName.Item(DIObj)
                    oNodeDIObject.Attributes.Append(oAttributeTable)
                    ' Property keys are not grouped by object, so the whole table is scanned once
                    ' per object and keys are matched by their "Object." prefix.
                    For Each Key As String In htDIObjectProperty_FieldName.Keys
                        If Key.StartsWith(DIObj & ".") Then
                            ' The property name is everything after the first dot, so
                            ' "Orders.CardCode" gives "CardCode".
                            Propname = Key.Substring(Key.IndexOf(".") + 1)
                            FieldName = htDIObjectProperty_FieldName.Item(Key)
                            oNode = oXmlDoc.CreateNode(XmlNodeType.Element, "Property", "")
                            oAttributeTable = oXmlDoc.CreateAttribute("Name")
                            oAttributeTable.Value = Propname
                            oNode.Attributes.Append(oAttributeTable)
                            oNodeSub = oXmlDoc.CreateNode(XmlNodeType.Element, "Alias", "")
                            oNodeSub.InnerText = FieldName
                            oNode.AppendChild(oNodeSub)
                            oNodeDIObject.AppendChild(oNode)
                        End If
                    Next
                    oXmlDoc.SelectSingleNode("Objects").AppendChild(oNodeDIObject)
                Next
                ' Uses the same extension rule as LoadFile, so a file saved here under a given
                ' name is read back by LoadFile through the matching path.
                If pFileName.EndsWith(".o1dimap") Then
                    StrToGzFile(Objets.StrCleanInnerXML(oXmlDoc.InnerXml, False), pFileName, _K)
                    oXmlDoc.LoadXml(Objets.StrCleanInnerXML(GzFileToStr(pFileName, _K), False))
                Else
                    oXmlDoc.Save(pFileName)
                End If
            End Sub
            ''' <summary>
            ''' Hashtable.Item returns Nothing for a missing key. This and the other lookup
            ''' functions therefore return Nothing, rather than throwing, when the name is not
            ''' mapped.
            ''' </summary>
            Public Function GetTableName(ByVal pDIObjectName As String) As String
                Return htDIObject_TableName.Item(pDIObjectName)
            End Function
            Public Function GetTableNameFromObjectID(ByVal pObjectID As Integer) As String
                ' The enum member name for the ID, minus its first character, is used as the
                ' object name, so an ID whose member is oOrders looks up "Orders". An ID that is
                ' not a member gives no name, and Substring then throws.
                Return htDIObject_TableName.Item(System.Enum.GetName(GetType(SAPbobsCOM.BoObjectTypes), pObjectID).Substring(1))
            End Function

            Public Function GetDIObjectName(ByVal pTableName As String) As String
                Return htTableName_DIObject.Item(pTableName)
            End Function

            Public Function GetDBFieldName(ByVal pDIObjectName As String, ByVal pDIPropertyName As String) As String
                Dim key As String = pDIObjectName & "." & pDIPropertyName

                Return htDIObjectProperty_FieldName.Item(key)
            End Function

            Public Function GetDIPropertyName(ByVal pTableName As String, ByVal pFieldName As String) As String
                Dim key As String = pTableName & "." & pFieldName

                Return htTableNameFieldName_DIProperty.Item(key)
            End Function

            ''' <summary>
            ''' Reads a file written by BytesToGzFile and returns its uncompressed bytes. Without a
            ''' password the file is decompressed directly. With one, the whole file is first Triple
            ''' DES decrypted in memory and the result is then decompressed, the reverse of the
            ''' write order. On failure the file and gzip streams are closed before the exception is
            ''' rethrown.
            ''' </summary>
            Private Shared Function GzFileToBytes(ByVal pSourceFile As String, Optional ByVal DecryptPassword As String = "") As Byte()
                Dim GZ As System.IO.Compression.GZipStream = Nothing
                Dim _MyFileStream As FileStream = Nothing

                Try
                    Dim fileSize As Int32
                    Dim bytFileSize() As Byte
                    Dim bytCrypted() As Byte
                    Dim bytFinal() As Byte
                    Dim Encoder As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

                    If DecryptPassword = "" Then
                        _MyFileStream = New FileStream(pSourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
                        GZ = New System.IO.Compression.GZipStream(_MyFileStream, System.IO.Compression.CompressionMode.Decompress)

                        Dim _FileInfo As New System.IO.FileInfo(pSourceFile)
                        ' ReDim gives length*20+1 bytes as a first guess. ReadAllBytesFromStream
                        ' grows and trims the buffer, so the guess only affects how often it
                        ' reallocates.
                        ReDim bytFinal(Convert.ToInt32(_FileInfo.Length) * 20)

                        ReadAllBytesFromStream(GZ, bytFinal)

                        If _MyFileStream IsNot Nothing Then _MyFileStream.Close()
                        If GZ IsNot Nothing Then GZ.Close()

                        Return bytFinal
                    Else


                        ' The password is wrapped in fixed characters and hashed with Objets.MD5,
                        ' and the ISO-8859-1 bytes of that hash text become the Triple DES key.
                        ' BytesToGzFile derives the key the same way, so both sides must be given
                        ' the same password.
                        Dim passwordAsMD5 As String = Objets.MD5("¨$" & DecryptPassword & "¤ ", False)
                        Dim bytKey() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}

                        bytFileSize = Encoder.GetBytes(passwordAsMD5)

                        _MyFileStream = New FileStream(pSourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

                        ' ReDim with the file length as upper bound allocates one extra byte. For
                        ' a 1000-byte file the array has 1001 elements, so writing Length - 1
                        ' bytes below passes exactly the 1000 bytes read.
                        ReDim bytCrypted(CInt(_MyFileStream.Length))
                        _MyFileStream.Read(bytCrypted, 0, CInt(_MyFileStream.Length))

                        Dim cryptoDecrypt As System.Security.Cryptography.TripleDESCryptoServiceProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
                        Dim ICT As System.Security.Cryptography.ICryptoTransform = cryptoDecrypt.CreateDecryptor(bytFileSize, bytKey)

                        'Step 2. Decrypt it
                        Dim strOUT As New System.IO.MemoryStream
                        Dim csD As New System.Security.Cryptography.CryptoStream(strOUT, ICT, System.Security.Cryptography.CryptoStreamMode.Write)

                        csD.Write(bytCrypted, 0, bytCrypted.Length - 1)
                        ' FlushFinalBlock processes the last block and strips its padding. Only
                        ' after that is the memory stream rewound, so decompression starts at the
                        ' first decrypted byte.
                        csD.FlushFinalBlock()
                        strOUT.Position = 0


                        GZ = New System.IO.Compression.GZipStream(strOUT, IO.Compression.CompressionMode.Decompress)

                        ' The array is reused as a tiny buffer. ReadAllBytesFromStream enlarges it
                        ' to 4096 bytes before the first read and returns it, through ByRef,
                        ' trimmed to the decompressed length.
                        ReDim bytCrypted(1)


                        ReadAllBytesFromStream(GZ, bytCrypted)


                        csD.Close()
                        GZ.Close()


                        If _MyFileStream IsNot Nothing Then _MyFileStream.Close()

                        Return bytCrypted

                    End If
                Catch ex As Exception
                    If _MyFileStream IsNot Nothing Then _MyFileStream.Close()
                    If GZ IsNot Nothing Then GZ.Close()
                    Throw
                End Try

            End Function

            ''' <summary>
            ''' Decodes the decompressed bytes as UTF-16 little-endian, the same encoding
            ''' StrToGzFile uses, so text round-trips through the pair.
            ''' </summary>
            Private Shared Function GzFileToStr(ByVal pSourceFile As String, Optional ByVal DecryptPassword As String = "") As String
                Dim coder As System.Text.Encoding = New System.Text.UnicodeEncoding

                Return coder.GetString(GzFileToBytes(pSourceFile, DecryptPassword))
            End Function
            ''' <summary>
            ''' Reads the stream to its end into a growing buffer and returns the byte count,
            ''' leaving the buffer resized to exactly that count. Each read asks for up to 4096
            ''' bytes at the current offset. The buffer is doubled whenever fewer than 4096 free
            ''' bytes remain after the offset.
            ''' </summary>
            Private Shared Function ReadAllBytesFromStream(ByVal stream As System.IO.Compression.GZipStream, ByRef buffer As Byte()) As Integer
                Dim offset As Integer = 0
                Dim totalCount As Integer = 0
                Dim bytesRead As Integer = 0
                If buffer.Length < 4096 Then
                    Array.Resize(buffer, 4096)
                End If
                While True
                    bytesRead = stream.Read(buffer, offset, 4096)
                    If bytesRead = 0 Then
                        Exit While
                    End If
                    offset += bytesRead
                    totalCount += bytesRead
                    ' Example: starting at 4096 bytes, a full 4096-byte read leaves offset 4096,
                    ' so the buffer doubles to 8192. A further 1000-byte read gives offset 5096,
                    ' and 8192 < 9096 doubles it to 16384. The next read returns 0, and the buffer
                    ' is cut to 5096.
                    If buffer.Length < (offset + 4096) Then
                        Array.Resize(buffer, 2 * buffer.Length)
                    End If
                End While
                Array.Resize(buffer, totalCount)
                Return totalCount
            End Function
            ''' <summary>
            ''' Encodes the string as UTF-16 and hands the bytes to BytesToGzFile. GzFileToStr
            ''' decodes with the same encoding.
            ''' </summary>
            Private Shared Sub StrToGzFile(ByRef pStr As String, ByVal pDestinationFile As String, Optional ByVal EncryptPassword As String = "")
                Dim coder As System.Text.Encoding = New System.Text.UnicodeEncoding()
                Dim by As Byte() = coder.GetBytes(pStr)
                BytesToGzFile(by, pDestinationFile, EncryptPassword)
            End Sub

            ''' <summary>
            ''' Writes the bytes as a gzip file. When a password is given, it instead
            ''' gzip-compresses them in memory and writes the Triple DES encryption of the
            ''' compressed bytes. FileMode.Create overwrites any existing file.
            ''' </summary>
            Private Shared Sub BytesToGzFile(ByRef pBytes() As Byte, ByVal pDestinationFile As String, Optional ByVal EncryptPassword As String = "")
                Dim Encoder As System.Text.Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

                Dim bytResult() As Byte = pBytes

                Dim GZ As System.IO.Compression.GZipStream = Nothing

                If EncryptPassword = "" Then
                    Dim _MyFileStream As FileStream = Nothing
                    _MyFileStream = New FileStream(pDestinationFile, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read)

                    GZ = New System.IO.Compression.GZipStream(_MyFileStream, System.IO.Compression.CompressionMode.Compress)

                    GZ.Write(bytResult, 0, bytResult.Length)

                    ' Closing the gzip stream first writes its final compressed block and footer
                    ' into the file stream, before that stream is closed.
                    If GZ IsNot Nothing Then GZ.Close()
                    If _MyFileStream IsNot Nothing Then
                        _MyFileStream.Close()
                    End If
                Else
                    Dim passwordAsMD5 As String = Objets.MD5("¨$" & EncryptPassword & "¤ ", False)
                    Dim bytKey() As Byte = {0, 0, 0, 0, 0, 0, 0, 0}
                    Dim memstream As New IO.MemoryStream
                    GZ = New System.IO.Compression.GZipStream(memstream, System.IO.Compression.CompressionMode.Compress)
                    GZ.Write(bytResult, 0, bytResult.Length)
                    GZ.Flush()
                    ' The gzip stream must be closed before ToArray so the memory stream holds the
                    ' complete compressed data, footer included. MemoryStream.ToArray still works
                    ' after the stream is closed.
                    GZ.Close()

                    bytResult = memstream.ToArray
                    Dim bytFileSize() As Byte = Encoder.GetBytes(passwordAsMD5)


                    Dim cryptoEncrypt As System.Security.Cryptography.TripleDESCryptoServiceProvider = New System.Security.Cryptography.TripleDESCryptoServiceProvider

                    Dim ICT As System.Security.Cryptography.ICryptoTransform = cryptoEncrypt.CreateEncryptor(bytFileSize, bytKey)

                    Dim csE As System.Security.Cryptography.CryptoStream
                    Dim strIN As New System.IO.FileStream(pDestinationFile, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.Read)
                    csE = New System.Security.Cryptography.CryptoStream(strIN, ICT, System.Security.Cryptography.CryptoStreamMode.Write)

                    csE.Write(bytResult, 0, bytResult.Length)


                    ' FlushFinalBlock pads and writes the last encrypted block. The file stream is
                    ' closed right after, so without this call the final block would never reach
                    ' the file.
                    csE.FlushFinalBlock()
                    strIN.Close()
                    csE.Close()
                    memstream.Close()
                End If
            End Sub

        End Class


        Partial Public Class ServiceContracts 'Gestion des contrats
            Public Shared Function CheckInstall(Optional ByVal pAskUserConfirmation As Boolean = True, Optional ByVal pWaitForB1Notif As Boolean = True, Optional ByVal pUseB1ProgressBar As Boolean = True, Optional ByVal pUseB1StatusBar As Boolean = True, Optional ByVal pWinFormProgressBar As System.Windows.Forms.ProgressBar = Nothing, Optional ByVal pWinFormLabel As System.Windows.Forms.Label = Nothing) As Boolean
                CheckInstall = SBOTools.CheckInstall(My.Application.Info.DirectoryPath & "\DI_ServiceContracts.o1umd", pAskUserConfirmation, pWaitForB1Notif, pUseB1ProgressBar, pUseB1StatusBar, pWinFormProgressBar, pWinFormLabel)
                Dim oRs As SAPbobsCOM.Recordset
                oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                oRs.DoQuery("SELECT 1 from ""@OPT1_CTR_STATUS"" ")
                If oRs.EoF Then
                    oRs.DoQuery("Insert into ""@OPT1_CTR_STATUS"" (""Code"", ""Name"") values ('1','1')")
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs) : oRs = Nothing
            End Function

            Public Shared Function GetEnumValueForStatut(pRequiredStatus As SAPbobsCOM.BoSvcContractStatus) As Integer
                Static contractApprovedValue As Integer = -1
                Static contractFrozenValue As Integer = -1
                Static contractDraftValue As Integer = -1
                Static contractTerminatedValue As Integer = -1
                ' Only the Approved value is checked as the "not loaded" sentinel. If no row
                ' exists for the version even after UpdateCtrStatuts, all four stay -1 and the
                ' next call queries again.
                If contractApprovedValue = -1 Then
                    Dim oRs As SAPbobsCOM.Recordset
                    oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                    ' Rows are matched on U_B1Version equal to SBOcomp.Version as text, so a
                    ' version change makes the stored row miss and triggers UpdateCtrStatuts.
                    oRs.DoQuery("SELECT * from ""@OPT1_CTR_STATUS"" where ""U_B1Version""='" & SBOcomp.Version.ToString() & "' ")
                    If oRs.EoF Then
                        UpdateCtrStatuts()
                    End If
                    oRs.DoQuery("SELECT * from ""@OPT1_CTR_STATUS"" where ""U_B1Version""='" & SBOcomp.Version.ToString() & "' ")
                    If Not oRs.EoF Then
                        contractDraftValue = oRs.Fields.Item("U_DraftValue").Value
                        contractFrozenValue = oRs.Fields.Item("U_FrozenValue").Value
                        contractApprovedValue = oRs.Fields.Item("U_ApprovedValue").Value
                        contractTerminatedValue = oRs.Fields.Item("U_TerminatedValue").Value
                    End If
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs) : oRs = Nothing
                End If
                ' A status outside these four cases matches nothing, and the function then returns
                ' 0, the default value of Integer.
                Select Case pRequiredStatus
                    Case SAPbobsCOM.BoSvcContractStatus.cts_Approved
                        Return contractApprovedValue
                    Case SAPbobsCOM.BoSvcContractStatus.cts_Draft
                        Return contractDraftValue
                    Case SAPbobsCOM.BoSvcContractStatus.cts_Frozen
                        Return contractFrozenValue
                    Case SAPbobsCOM.BoSvcContractStatus.cts_Terminated
                        Return contractTerminatedValue
                End Select
            End Function


            Private Shared Sub UpdateCtrStatuts()

                Dim bTansBegun As Boolean = False
                Dim monDico As New Dictionary(Of String, Integer)
                ' An open transaction is rolled back before any work, and the flag makes the
                ' method throw at the end. The caller's transactional work is therefore lost and
                ' must be run again.
                If SBOcomp.InTransaction Then
                    bTansBegun = True
                    SBOcomp.EndTransaction(BoWfTransOpt.wf_RollBack)
                End If

                monDico.Add(CheckEffectiveStatut(BoSvcContractStatus.cts_Approved, False), BoSvcContractStatus.cts_Approved)
                monDico.Add(CheckEffectiveStatut(BoSvcContractStatus.cts_Draft, False), BoSvcContractStatus.cts_Draft)
                monDico.Add(CheckEffectiveStatut(BoSvcContractStatus.cts_Frozen, False), BoSvcContractStatus.cts_Frozen)
                monDico.Add(CheckEffectiveStatut(BoSvcContractStatus.cts_Terminated, False), BoSvcContractStatus.cts_Terminated)

                ' The table is emptied and a single row with Code '1' is recreated, then one
                ' UPDATE sets the version and every recognised value on that row.
                SBOTools.SQLExec("DELETE FROM ""@OPT1_CTR_STATUS""")
                SBOTools.SQLExec("Insert into ""@OPT1_CTR_STATUS"" (""Code"", ""Name"") values ('1','1')")
                Dim monSQL As String = "Update ""@OPT1_CTR_STATUS"" set ""U_B1Version""='" & SBOcomp.Version.ToString & "' "
                For Each key As String In monDico.Keys
                    ' Only the keys D, F, A and T set a column, and any other key is skipped by
                    ' this statement. For example, if the Frozen status returned "A",
                    ' U_ApprovedValue would receive the numeric value of cts_Frozen, which
                    ' GetEnumValueForStatut then hands out for cts_Approved.
                    Select Case key
                        Case "D"
                            monSQL &= ", ""U_DraftValue""=" & monDico(key).ToString()
                        Case "F"
                            monSQL &= ", ""U_FrozenValue""=" & monDico(key).ToString()
                        Case "A"
                            monSQL &= ", ""U_ApprovedValue""=" & monDico(key).ToString()
                        Case "T"
                            monSQL &= ", ""U_TerminatedValue""=" & monDico(key).ToString()
                    End Select

                Next
                SBOTools.SQLExec(monSQL)

                If bTansBegun Then
                    Throw New Exception("Transaction interrompue. Veuillez relancer le traitement")
                End If


            End Sub
        End Class

    End Class



End Class
