' Stand-in for the SAP Business One DI API (SAPbobsCOM interop): the SAP tables of a company
' database. On the first connection to a company the schema gets, empty, the SAP tables the code
' reads and the DI objects write, with the columns they use; runs and tests put their rows in.
Imports Npgsql

Friend Module Catalogue

    ' The code names SAP tables unquoted (FROM CUFD), which HANA reads in upper case and PostgreSQL
    ' in lower case: each SAP table "CUFD" gets a view cufd showing all its columns, made again
    ' when a user field changes the table.

    ' NNM1."ObjectCode" is text in SAP B1, but the code compares it with numbers ("ObjectCode"=23),
    ' which HANA converts and PostgreSQL refuses: the series of the (numbered) SAP objects keep it
    ' as a number here.

    ' Marketing document families: header table prefix O + p, lines p1, line expenses p2,
    ' header expenses p3, tax and address extension p12.
    Friend ReadOnly DocumentPrefixes As String() = {"INV", "RIN", "DLN", "RDN", "RDR", "QUT", "PCH", "RPC", "PDN", "RPD", "POR", "IGN", "IGE", "DRF", "PQT"}

    ''' <summary>
    ''' Each table here has only the columns listed, while the tables of a real SAP Business One
    ''' company database have many more, so a query that names any other column fails in this stub
    ''' where it would run against SAP.
    ''' </summary>
    Private ReadOnly Tables As String() = {
        "OUSR (""USERID"" integer, ""USER_CODE"" varchar(25), ""SUPERUSER"" char(1) DEFAULT 'N', ""E_Mail"" varchar(100), ""Locked"" char(1) DEFAULT 'N')",
        "CINF (""InstallNo"" varchar(32), ""Version"" integer)",
        "OADM (""CompnyName"" varchar(100), ""DecSep"" varchar(1) DEFAULT ',', ""ThousSep"" varchar(1) DEFAULT ' ', ""TreePricOn"" char(1) DEFAULT 'N', ""SumDec"" smallint DEFAULT 2, ""PriceDec"" smallint DEFAULT 2, ""RateDec"" smallint DEFAULT 4, ""QtyDec"" smallint DEFAULT 2, ""PercentDec"" smallint DEFAULT 2, ""MeasureDec"" smallint DEFAULT 2)",
        "ONNM (""ObjectCode"" varchar(20), ""AutoKey"" integer)",
        "NNM1 (""ObjectCode"" integer, ""Series"" integer, ""SeriesName"" varchar(8), ""NextNumber"" integer)",
        "OUQR (""IntrnalKey"" integer PRIMARY KEY, ""QCategory"" integer, ""QName"" varchar(100), ""QString"" text)",
        "OQCN (""CategoryId"" integer PRIMARY KEY, ""CatName"" varchar(30))",
        "CSHS (""IndexID"" integer PRIMARY KEY, ""FormID"" varchar(20), ""ItemID"" varchar(50), ""ColID"" varchar(50), ""ActionT"" varchar(1), ""QueryId"" integer, ""Refresh"" char(1) DEFAULT 'N', ""FieldID"" varchar(50), ""ByField"" char(1) DEFAULT 'N')",
        "OCRY (""Code"" varchar(3), ""Name"" varchar(100), ""AddrFormat"" integer)",
        "OADF (""Code"" integer, ""Name"" varchar(50), ""Format"" text)",
        "OCST (""Code"" varchar(3), ""Country"" varchar(3), ""Name"" varchar(100))",
        "OEXD (""ExpnsCode"" integer, ""ExpnsName"" varchar(20), ""VatGroupI"" varchar(8), ""VatGroupO"" varchar(8))",
        "OITM (""ItemCode"" varchar(50), ""ItemName"" varchar(200), ""ItmsGrpCod"" integer, ""FirmCode"" integer, ""TreeType"" char(1) DEFAULT 'N', ""BWeight1"" numeric(19,6))",
        "OITT (""Code"" varchar(50), ""TreeType"" char(1), ""HideComp"" char(1) DEFAULT 'N')",
        "OITB (""ItmsGrpCod"" integer)",
        "OITG (""ItmsTypCod"" integer)",
        "OMRC (""FirmCode"" integer)",
        "OWHS (""WhsCode"" varchar(8), ""WhsName"" varchar(100))",
        "OWGT (""UnitCode"" integer, ""UnitDisply"" varchar(10), ""UnitName"" varchar(20))",
        "OPLN (""ListNum"" integer, ""ListName"" varchar(32))",
        "ITM1 (""ItemCode"" varchar(50), ""PriceList"" integer, ""Price"" numeric(19,6), ""Currency"" varchar(3))",
        "ATC1 (""AbsEntry"" integer, ""Line"" integer, ""srcPath"" varchar(254), ""trgtPath"" varchar(254), ""FileName"" varchar(254), ""FileExt"" varchar(8), ""Date"" timestamp)",
        "OCRD (""CardCode"" varchar(15) PRIMARY KEY, ""CardName"" varchar(100), ""CardType"" char(1) DEFAULT 'C', ""FrozenFor"" char(1) DEFAULT 'N', ""ECVatGroup"" varchar(8), ""ListNum"" integer, ""CntctPrsn"" varchar(90), ""DflAccount"" varchar(50), ""BankCode"" varchar(30), ""DflBranch"" varchar(50), ""BankCountr"" varchar(3), ""PymCode"" varchar(15), ""PaymBlock"" char(1) DEFAULT 'N', ""PyBlckDesc"" integer, ""ShipToDef"" varchar(50), ""BillToDef"" varchar(50), ""VatStatus"" char(1) DEFAULT 'Y')",
        "CRD1 (""CardCode"" varchar(15), ""LineNum"" integer, ""Address"" varchar(50), ""AdresType"" char(1), ""Street"" varchar(100), ""StreetNo"" varchar(100), ""Block"" varchar(100), ""Building"" varchar(254), ""ZipCode"" varchar(20), ""City"" varchar(100), ""County"" varchar(100), ""State"" varchar(3), ""Country"" varchar(3), ""GlblLocNum"" varchar(50))",
        "OCPR (""CardCode"" varchar(15), ""CntctCode"" integer, ""Name"" varchar(50))",
        "OSPG (""CardCode"" varchar(15), ""LineNum"" integer, ""ObjType"" char(1), ""ObjKey"" integer)",
        "OCRB (""CardCode"" varchar(15), ""LineNum"" integer, ""BankCode"" varchar(30), ""Account"" varchar(50), ""Branch"" varchar(50), ""Country"" varchar(3))",
        "OCTR (""ContractID"" integer PRIMARY KEY, ""CstmrCode"" varchar(15), ""Descriptio"" varchar(254), ""CntrcType"" char(1), ""Status"" char(1), ""SrvcType"" char(1), ""StartDate"" timestamp, ""EndDate"" timestamp, ""TermDate"" timestamp, ""Renewal"" char(1) DEFAULT 'N', ""RemindUnit"" char(1), ""RemindVal"" integer, ""ResolUnit"" char(1), ""ResolTime"" integer, ""RespUnit"" char(1), ""RespTime"" integer, " &
            """InclHolid"" char(1), ""InclLabor"" char(1), ""InclParts"" char(1), ""InclTravel"" char(1), " &
            """MonEnable"" char(1), ""MonStart"" timestamp, ""MonEnd"" timestamp, ""TueEnable"" char(1), ""TueStart"" timestamp, ""TueEnd"" timestamp, ""WedEnable"" char(1), ""WedStart"" timestamp, ""WedEnd"" timestamp, " &
            """ThuEnable"" char(1), ""ThuStart"" timestamp, ""ThuEnd"" timestamp, ""FriEnable"" char(1), ""FriStart"" timestamp, ""FriEnd"" timestamp, ""SatEnable"" char(1), ""SatStart"" timestamp, ""SatEnd"" timestamp, ""SunEnable"" char(1), ""SunStart"" timestamp, ""SunEnd"" timestamp)",
        "CTR1 (""ContractID"" integer, ""Line"" integer, ""InsID"" integer, ""ManufSN"" varchar(36), ""InternalSN"" varchar(36), ""ItemCode"" varchar(50), ""ItemName"" varchar(100), ""ItmsGrpCod"" integer, ""StartDate"" timestamp, ""EndDate"" timestamp, ""TermDate"" timestamp)",
        "OINS (""insID"" integer PRIMARY KEY, ""customer"" varchar(15), ""itemCode"" varchar(50), ""internalSN"" varchar(36), ""instLction"" varchar(100), ""contract"" integer, ""status"" char(1) DEFAULT 'A')",
        "OMSG (""Code"" integer PRIMARY KEY, ""Subject"" varchar(254), ""MsgText"" text, ""AtcEntry"" integer, ""UserSign"" integer, ""RecDate"" timestamp)",
        "OAIB (""AlertCode"" integer, ""UserSign"" integer, ""Opened"" char(1) DEFAULT 'N', ""RecDate"" timestamp, ""WasRead"" char(1) DEFAULT 'N')",
        "OUPT (""AbsId"" varchar(20) PRIMARY KEY, ""Name"" varchar(100), ""ParentID"" varchar(20), ""Options"" varchar(1))",
        "UPT1 (""AbsId"" varchar(20), ""LineNum"" integer, ""FormType"" varchar(20))",
        "USR3 (""UserLink"" integer, ""PermId"" varchar(20), ""Permission"" char(1))",
        "OUTB (""TableName"" varchar(20) PRIMARY KEY, ""Descr"" varchar(30), ""TblNum"" integer, ""ObjectType"" varchar(20) DEFAULT '0', ""Archivable"" varchar(1) DEFAULT 'N')",
        "CUFD (""TableID"" varchar(20), ""FieldID"" integer, ""AliasID"" varchar(50), ""Descr"" varchar(80), ""TypeID"" varchar(1), ""EditType"" varchar(1), ""SizeID"" integer, ""EditSize"" integer, ""Dflt"" varchar(254), ""NotNull"" char(1) DEFAULT 'N', ""IndexID"" char(1) DEFAULT 'N', ""RTable"" varchar(20), ""RelUDO"" varchar(20), PRIMARY KEY (""TableID"", ""FieldID""))",
        "UFD1 (""TableID"" varchar(20), ""FieldID"" integer, ""IndexID"" integer, ""FldValue"" varchar(254), ""Descr"" varchar(254))",
        "OUKD (""TableName"" varchar(20), ""KeyId"" integer, ""KeyName"" varchar(10), ""UniqueKey"" varchar(1) DEFAULT 'N')",
        "UKD1 (""TableName"" varchar(20), ""KeyId"" integer, ""SubKeyId"" integer, ""ColAlias"" varchar(20))",
        "OUDO (""Code"" varchar(20) PRIMARY KEY, ""Name"" varchar(100), ""TableName"" varchar(19), ""TYPE"" varchar(1), ""MngSeries"" varchar(1) DEFAULT 'N', ""CanDelete"" varchar(1) DEFAULT 'Y', ""CanClose"" varchar(1) DEFAULT 'N', ""CanCancel"" varchar(1) DEFAULT 'N', ""CanFind"" varchar(1) DEFAULT 'N', ""CanLog"" varchar(1) DEFAULT 'N', ""CanDefForm"" varchar(1) DEFAULT 'N')",
        "UDO1 (""Code"" varchar(20), ""SonNum"" integer, ""TableName"" varchar(19), ""SonName"" varchar(50))"
    }

    Private Function DocumentTables(p As String) As String()
        Return {
            "O" & p & " (""DocEntry"" integer PRIMARY KEY, ""DocNum"" integer, ""ObjType"" varchar(20), ""Series"" integer, ""CardCode"" varchar(15), ""CardName"" varchar(100), ""DocDate"" timestamp, ""DocDueDate"" timestamp, ""TaxDate"" timestamp, ""Address"" varchar(254), ""Address2"" varchar(254), ""ShipToCode"" varchar(50), ""PayToCode"" varchar(50), ""DocSubType"" varchar(2) DEFAULT '--', ""Handwrtten"" char(1) DEFAULT 'N', ""Installmnt"" integer DEFAULT 1, ""CntctCode"" integer, ""SlpCode"" integer DEFAULT -1, ""PeyMethod"" varchar(15), ""DiscPrcnt"" numeric(19,6) DEFAULT 0, ""AtcEntry"" integer, ""CANCELED"" char(1) DEFAULT 'N')",
            p & "1 (""DocEntry"" integer, ""LineNum"" integer, ""VisOrder"" integer, ""ObjType"" varchar(20), ""ItemCode"" varchar(50), ""Dscription"" varchar(200), ""Quantity"" numeric(19,6) DEFAULT 0, ""Price"" numeric(19,6) DEFAULT 0, ""PriceBefDi"" numeric(19,6) DEFAULT 0, ""DiscPrcnt"" numeric(19,6) DEFAULT 0, ""LineTotal"" numeric(19,6) DEFAULT 0, ""Weight1"" numeric(19,6) DEFAULT 0, ""ShipToCode"" varchar(50), ""TreeType"" char(1) DEFAULT 'N', ""LineStatus"" char(1) DEFAULT 'O')",
            p & "2 (""DocEntry"" integer, ""LineNum"" integer, ""GroupNum"" integer, ""ExpnsCode"" integer, ""LineTotal"" numeric(19,6) DEFAULT 0)",
            p & "3 (""DocEntry"" integer, ""LineNum"" integer, ""ExpnsCode"" integer, ""LineTotal"" numeric(19,6) DEFAULT 0)",
            p & "12 (""DocEntry"" integer PRIMARY KEY, ""StreetS"" varchar(100), ""StreetNoS"" varchar(100), ""BlockS"" varchar(100), ""BuildingS"" varchar(254), ""CityS"" varchar(100), ""ZipCodeS"" varchar(20), ""CountyS"" varchar(100), ""StateS"" varchar(3), ""CountryS"" varchar(3), ""Address2S"" varchar(50), ""Address3S"" varchar(50), ""GlbLocNumS"" varchar(50), " &
                """StreetB"" varchar(100), ""StreetNoB"" varchar(100), ""BlockB"" varchar(100), ""BuildingB"" varchar(254), ""CityB"" varchar(100), ""ZipCodeB"" varchar(20), ""CountyB"" varchar(100), ""StateB"" varchar(3), ""CountryB"" varchar(3), ""Address2B"" varchar(50), ""Address3B"" varchar(50), ""GlbLocNumB"" varchar(50))",
            "I" & p & "1 (""DocEntry"" integer, ""LineNum"" integer, ""BaseLinNum"" integer, ""BatchNum"" varchar(36), ""Quantity"" numeric(19,6) DEFAULT 0)"
        }
    End Function

    ''' <summary>
    ''' Creates the company schema and the SAP tables it lacks, under a lock that keeps two
    ''' sessions from creating them at the same time.
    ''' </summary>
    Friend Sub Prepare(cn As NpgsqlConnection, schema As String)
        ' The DI API works only on a company database that SAP has already set up; this stub
        ' instead creates the schema and any missing tables itself, and leaves them empty.
        Using tr = cn.BeginTransaction(), cmd As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext(@k))", cn, tr)
            cmd.Parameters.AddWithValue("k", "SBO:" & schema)
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            cmd.CommandText = "CREATE SCHEMA IF NOT EXISTS " & CompanyClass.Q(schema)
            cmd.ExecuteNonQuery()
            Dim all As New List(Of String)(Tables)
            For Each p As String In DocumentPrefixes
                all.AddRange(DocumentTables(p))
            Next
            For Each t As String In all
                Dim name As String = t.Substring(0, t.IndexOf(" "c))
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS " & CompanyClass.Q(schema) & "." & CompanyClass.Q(name) & t.Substring(name.Length)
                cmd.ExecuteNonQuery()
                cmd.CommandText = "CREATE OR REPLACE VIEW " & CompanyClass.Q(schema) & "." & CompanyClass.Q(name.ToLowerInvariant()) & " AS SELECT * FROM " & CompanyClass.Q(schema) & "." & CompanyClass.Q(name)
                cmd.ExecuteNonQuery()
            Next
            tr.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Drops the lower-case view of a SAP table before its columns change.
    ''' </summary>
    Friend Sub DropView(comp As CompanyClass, table As String)
        If table.ToLowerInvariant() <> table Then comp.Run("DROP VIEW IF EXISTS " & CompanyClass.Q(table.ToLowerInvariant()))
    End Sub

    Friend Sub CreateView(comp As CompanyClass, table As String)
        If table.ToLowerInvariant() <> table AndAlso Not table.StartsWith("@") Then
            comp.Run("CREATE OR REPLACE VIEW " & CompanyClass.Q(table.ToLowerInvariant()) & " AS SELECT * FROM " & CompanyClass.Q(table))
        End If
    End Sub

End Module
