Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Web
Imports System.ServiceProcess

''' <summary>
''' Page class whose shared web methods each read the connection settings from setting.ini, open
''' their own SqlConnection, run their queries and return text. The methods keep no shared state
''' between calls. The read methods return a JSON-serialized DataSet. FiyatKaydet and KayitlariAl
''' return "ok". Every method returns a string starting with "(Error)" when its main Try fails, so
''' callers must check that prefix before parsing the result as JSON.
''' </summary>
Public Class Fiyatdegisim
    Inherits System.Web.UI.Page
    Public Shared DataRefres As Integer = 0
    ''' <summary>
    ''' Shared, so one value serves every request and session in the application domain, and each
    ''' Page_Load overwrites it.
    ''' </summary>
    Public Shared versiyon As String = ""

    ''' <summary>
    ''' Reads the file version resource of the assembly file that holds this code, found through its
    ''' on-disk Location, rather than the assembly's own version attribute.
    ''' </summary>
    Function GetVersion() As String

        Dim thisAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(thisAssembly.Location)
        Return fileVersion.FileVersion
    End Function
    ''' <summary>
    ''' Refreshes the shared version text on every page request, so it always matches the deployed
    ''' assembly file.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        versiyon = GetVersion()
    End Sub

    ''' <summary>
    ''' Loads the lookup lists the page needs at start: the firm's divisions, the special codes and
    ''' the active POSACK rows. All three queries run as one batch, so the DataSet receives three
    ''' tables named Table, Table1 and Table2 in that order. The data argument is not read.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function FirstLoad(ByVal data As String) As String
        Dim donenDeger = ""
        ' Every setting is read separately from setting.ini at the application root. ReadINI
        ' returns an empty string for a missing key, so an absent key silently produces an empty
        ' database or table prefix in the SQL text below.
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            ' SQL Server login credentials go straight into the connection string, so a value
            ' containing a semicolon would be read as the start of another connection-string
            ' keyword.
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                ' Session-level setting that makes SQL Server read string dates as day-month-year
                ' on this connection. Later statements compare or insert dd.MM.yyyy text and
                ' depend on it. It lasts as long as the connection, so it also covers commands
                ' that adapters create on the same connection.
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                ' Only logs the failure. Execution continues, so the following query fails and
                ' ends in the catch below.
                logkayit("Sql Bağlanmadı")
            End If
            Dim dt As New DataSet()
            sorgu.Connection = baglanti
            ' Database names and the table prefix from setting.ini are spliced into the object
            ' names. FIRMNR is compared with the quoted firm number text. POSACK has no database
            ' prefix, so it is read from the connection's default database, iSQLdatabase.
            sorgu.CommandText =
                    "
                                SELECT NR, NAME FROM " & iLOGOmaindatabase & "..L_CAPIDIV Where FIRMNR='" & iFIRMANO & "' ORDER BY LOGICALREF ASC;
                                SELECT CODETYPE, SPECODETYPE, SPETYP1, SPECODE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_SPECODES WHERE CODETYPE IN(1,4) AND SPECODETYPE IN(0,1);
                                SELECT * FROM POSACK WHERE ACTIVE=1;
                                                                
                                ;"

            ' The adapter builds its own command from the text and connection, so sorgu itself
            ' never runs this batch. Fill leaves an already-open connection open.
            Dim da As New SqlDataAdapter(sorgu.CommandText, baglanti)
            da.Fill(dt)
            ' Newtonsoft writes a DataSet as an object keyed by table name, each table holding an
            ' array of row objects.
            donenDeger = JsonConvert.SerializeObject(dt)

        Catch ex As Exception
            ' Err.Description carries the message of the exception just caught, so the client
            ' receives the same text that goes to Log.txt.
            logkayit("(Error): " & Err.Description)
            donenDeger = "(Error): " & Err.Description
        End Try


        ' Close runs in its own Try so that a failing close never replaces the result already
        ' prepared. Closing a connection that never opened is harmless.
        Try
            baglanti.Close()
        Catch
        End Try

        Return donenDeger
    End Function
    ''' <summary>
    ''' Returns material rows for the price-change grid, filtered by at most four optional filters
    ''' taken from marker-delimited sections of data. For each item and unit it shows the latest
    ''' open FIYATDEGISIM record and the two price-list prices defined by the AYAR settings. The row
    ''' shape matches GetFaturaDetay, so FiyatKaydet can save rows from either source.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetAllData(ByVal data As String) As String
        Dim donenDeger = ""
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            ' Same connection setup as the other web methods: concatenated credentials, then the
            ' dmy date format for this session.
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            ' Defaults of "0" apply when AYAR has no row for that TIP. If a TIP appears more than
            ' once, the row read last wins.
            Dim sAlisFiyatOncelik = "0"
            Dim sSatisFiyatOncelik = "0"
            Dim sTSatisFiyatOncelik = "0"
            sorgu.Connection = baglanti
            ' AYAR holds TIP/VALUE pairs. The oncelik value becomes the PRIORITY, and siralama or
            ' tsiralama the ORDERNR, used to pick rows from _PRCLIST.
            sorgu.CommandText = "SELECT TIP,VALUE FROM " & iSQLdatabase & "..AYAR;"
            sorgusonuc = sorgu.ExecuteReader()
            While (sorgusonuc.Read)
                If sorgusonuc("TIP").ToString = "oncelik" Then
                    sAlisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "siralama" Then
                    sSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "tsiralama" Then
                    sTSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If

            End While
            ' The reader must be closed before sorgu runs anything else on this connection,
            ' because a SqlConnection allows only one open reader without MARS.
            sorgusonuc.Close()
            ' Fixed schema built in code, so the JSON keeps the same columns even when no query
            ' runs. The Double columns receive reader values as strings, and the DataRow converts
            ' them on assignment. A string that cannot convert throws into the outer catch.
            Dim dtMalzeme As New DataSet()
            dtMalzeme.Tables.Add("Table")
            dtMalzeme.Tables("Table").Columns.Add("FIRMANO", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("ISYR", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("ISYRNO", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("MALZEMEREF", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("MKOD", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("MACK", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("BIRIMREF", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("BIRIM", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("FISTUR", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("FISREF", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("FISNO", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("LINEREF", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("TARIH", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("DEGISIMID", GetType(String))
            dtMalzeme.Tables("Table").Columns.Add("ALFIYAT", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("ALFIYATESKI", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("KARORAN", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("SATFIYAT", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("SATFIYATESKI", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("TANIMFIYATPERAKENDE", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("TANIMFIYATTOPTAN", GetType(Double))
            dtMalzeme.Tables("Table").Columns.Add("USERREF", GetType(String))
            ' KULADI and FATFLAG are never filled by the reader loop, so they serialize as "".
            ' GetFaturaDetay defaults FATFLAG to "1", which keeps the rows of the two methods
            ' distinguishable.
            dtMalzeme.Tables("Table").Columns.Add("KULADI", GetType(String)).DefaultValue = ""
            dtMalzeme.Tables("Table").Columns.Add("FATFLAG", GetType(String)).DefaultValue = ""

            Dim itemsref As String = ""
            Dim itemsSIRALAMA As String = ""
            Dim sAlisFiyatOncelik1 As String = ""
            Dim sbarkodlist As String = ""
            Dim sstokkodlist As String = ""
            Dim sstokbarkodlist As String = ""
            Dim stokkodtek As String = ""
            ' Parameters collected while the filters are built. They are attached to the main
            ' query only at the end, because the barcode-list loop below reuses sorgu and clears
            ' its parameters.
            Dim sorguparametreleri As New List(Of SqlParameter)
            Try
                ' Split(...)(1) returns the text between the first and second occurrence of the
                ' marker, or up to the end of the string if the marker appears once. For example,
                ' "<barkodtex_val>869<barkodtex_val>" gives "869". A missing marker makes index 1
                ' throw, and the empty Catch leaves the filter as "".
                sbarkodlist = Split(data, "<barkodtex_val>")(1)
            Catch
            End Try
            Try
                sstokkodlist = Split(data, "<stokkodtext_val>")(1)
            Catch
            End Try
            Try
                sstokbarkodlist = Split(data, "<stokbarkodlisttext_val>")(1)
            Catch
            End Try
            Try
                stokkodtek = Split(data, "<stokkodtektext_val>")(1)
            Catch
            End Try
            Try
                ' Single-barcode filter. The subquery takes the first matching ITEMREF, so an
                ' unknown barcode yields NULL, the equality is never true, and no item is
                ' returned.
                If sbarkodlist <> "" Then
                    itemsSIRALAMA = itemsSIRALAMA & " AND ITEM.LOGICALREF =(SELECT TOP 1 ITEMREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITBARCODE WHERE BARCODE=@barkod)"
                    sorguparametreleri.Add(New SqlParameter("@barkod", sbarkodlist))
                End If
                If sstokkodlist <> "" Then
                    ' The text must be a JSON array of objects with an MKOD property. Each element
                    ' gets its own parameter, so [{"MKOD":"A"},{"MKOD":"B"}] becomes " AND
                    ' ITEM.CODE IN(@mkod0,@mkod1) " with two parameters. An empty array adds no
                    ' filter.
                    Dim j As JArray = JArray.Parse(sstokkodlist)
                    Dim sstokkodlist1 = ""
                    Dim sira = 0
                    For Each p In j
                        If sstokkodlist1 = "" Then
                            sstokkodlist1 = sstokkodlist1 & "@mkod" & sira
                        Else
                            sstokkodlist1 = sstokkodlist1 & ",@mkod" & sira
                        End If
                        sorguparametreleri.Add(New SqlParameter("@mkod" & sira, p("MKOD").ToString))
                        sira = sira + 1
                    Next

                    If sstokkodlist1 <> "" Then itemsSIRALAMA = itemsSIRALAMA & " AND ITEM.CODE IN(" & sstokkodlist1 & ") "
                End If
                If sstokbarkodlist <> "" Then
                    ' The barcode-list text must be a JSON array of objects with a BARCODE-like
                    ' property named BARKOD. Each barcode is looked up separately, and every
                    ' ITEMREF found, including several for one barcode, is quoted and
                    ' comma-joined. Refs 10 and 12 become IN('10','12'). Barcodes with no match
                    ' are skipped, and if none match, no filter is added.
                    Dim j As JArray = JArray.Parse(sstokbarkodlist)
                    Dim itemsref1 = ""
                    For Each p In j
                        sorgu.Connection = baglanti
                        sorgu.CommandText = "SELECT ITEMREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITBARCODE WHERE BARCODE=@barkodliste"
                        ' Clearing is needed because sorgu is reused for each barcode and
                        ' AddWithValue would otherwise fail with a duplicate @barkodliste.
                        sorgu.Parameters.Clear()
                        sorgu.Parameters.AddWithValue("@barkodliste", p("BARKOD").ToString)
                        sorgusonuc = sorgu.ExecuteReader()
                        While (sorgusonuc.Read)
                            If itemsref1 = "" Then
                                itemsref1 = itemsref1 & "'" & sorgusonuc("ITEMREF").ToString & "'"
                            Else
                                itemsref1 = itemsref1 & ",'" & sorgusonuc("ITEMREF").ToString & "'"
                            End If

                        End While
                        sorgusonuc.Close()
                    Next
                    If itemsref1 <> "" Then itemsSIRALAMA = itemsSIRALAMA & " AND ITEM.LOGICALREF IN(" & itemsref1 & ") "
                End If
                ' Exact single-code filter. It combines with the other filters by AND, so every
                ' supplied filter must match.
                If stokkodtek <> "" Then
                    itemsSIRALAMA = itemsSIRALAMA & " AND ITEM.CODE =@stokkodtek"
                    sorguparametreleri.Add(New SqlParameter("@stokkodtek", stokkodtek))
                End If
                Dim sdetayitemsref = ""
                Dim sdetayitemsSIRALAMA = ""
            Catch ex As Exception
                ' A failure while building filters, such as malformed JSON or an element without
                ' the expected property, is logged and the method goes on with whatever filter
                ' text was built before the failure.
                logkayit("(FATDETAY_Query_Error): " & Err.Description)
            End Try


            ' With no filter at all, the main query is skipped and the method returns the empty
            ' fixed-schema table rather than listing every item.
            If itemsSIRALAMA <> "" Then
                sorgu.Connection = baglanti
                ' At most 500 active items (ACTIVE=0, CARDTYPE other than 22), each joined to the
                ' MAINUNIT=1 row of its unit set. The LEFT JOIN keeps items without such a unit,
                ' and their unit columns come back empty. History columns come from the newest
                ' DRM=0 FIYATDEGISIM row for the item and unit. ALFIYAT and ALFIYATESKI both read
                ' that row's ALFIYATESKI, and SATFIYAT is always 0. The two TANIMFIYAT columns
                ' read PTYPE 2 _PRCLIST rows with the configured PRIORITY and with ORDERNR set to
                ' siralama or tsiralama respectively.
                sorgu.CommandText =
                    "SELECT TOP 500 
                                FIRMANO=0,
                                ISYR='',
                                ISYRNO='0',
                                MALZEMEREF=ITEM.LOGICALREF,
                                MKOD=ITEM.CODE,
                                MACK=ITEM.NAME,
                                BIRIMREF=UNIT.LOGICALREF,
                                BIRIM=UNIT.CODE,
                                FISTUR='1',
                                FISREF='0',
                                FISNO='',
                                TARIH = ISNULL((SELECT TOP 1 CONVERT(varchar,TARIH,104) + ' ' + CONVERT(varchar,TARIH,8) AS TARIH FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),''),
                                DEGISIMID = ISNULL((SELECT TOP 1 ISNULL(ID, 0) As DEGISIMID FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 And MALZEMEREF=ITEM.LOGICALREF And BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                LINEREF='0',
                                ALFIYAT=ISNULL((SELECT TOP 1 ISNULL(ALFIYATESKI,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                ALFIYATESKI=ISNULL((SELECT TOP 1 ISNULL(ALFIYATESKI,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                KARORAN=ISNULL((SELECT TOP 1 ISNULL(KARORAN,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                SATFIYAT=0,
                                SATFIYATESKI=ISNULL((SELECT TOP 1 ISNULL(SATFIYATESKI,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND  MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                TANIMFIYATPERAKENDE=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.UOMREF = UNIT.LOGICALREF AND PSATPRC.PRIORITY = '" & sAlisFiyatOncelik & "' AND PSATPRC.ORDERNR = '" & sSatisFiyatOncelik & "' AND CURRENCY=160),0),
                                TANIMFIYATTOPTAN=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.UOMREF = UNIT.LOGICALREF AND PSATPRC.PRIORITY = '" & sAlisFiyatOncelik & "' AND PSATPRC.ORDERNR = '" & sTSatisFiyatOncelik & "' AND CURRENCY=160),0),
                                USERREF=0  
                                FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS ITEM 
                                LEFT OUTER JOIN " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL UNIT ON (ITEM.UNITSETREF = UNIT.UNITSETREF AND MAINUNIT=1) 
                                WHERE ITEM.CARDTYPE<>22 AND ITEM.ACTIVE=0 " & itemsSIRALAMA & ";"
                ' Removes the @barkodliste parameter left from the barcode loop and attaches the
                ' collected filter parameters in one step.
                sorgu.Parameters.Clear()
                sorgu.Parameters.AddRange(sorguparametreleri.ToArray())

                ' Each reader value is copied as text into the fixed-schema row. The DataRow
                ' converts the text for the Double columns, so the serialized prices are numbers,
                ' not strings.
                sorgusonuc = sorgu.ExecuteReader()
                Dim xmalzeme As DataRow
                While (sorgusonuc.Read)
                    xmalzeme = dtMalzeme.Tables("Table").NewRow
                    xmalzeme("FIRMANO") = sorgusonuc("FIRMANO").ToString
                    xmalzeme("ISYR") = sorgusonuc("ISYR").ToString
                    xmalzeme("ISYRNO") = sorgusonuc("ISYRNO").ToString
                    xmalzeme("MALZEMEREF") = sorgusonuc("MALZEMEREF").ToString
                    xmalzeme("MKOD") = sorgusonuc("MKOD").ToString
                    xmalzeme("MACK") = sorgusonuc("MACK").ToString
                    xmalzeme("BIRIMREF") = sorgusonuc("BIRIMREF").ToString
                    xmalzeme("BIRIM") = sorgusonuc("BIRIM").ToString
                    xmalzeme("FISTUR") = sorgusonuc("FISTUR").ToString
                    xmalzeme("FISREF") = sorgusonuc("FISREF").ToString
                    xmalzeme("FISNO") = sorgusonuc("FISNO").ToString
                    xmalzeme("LINEREF") = sorgusonuc("LINEREF").ToString
                    xmalzeme("TARIH") = sorgusonuc("TARIH").ToString
                    xmalzeme("DEGISIMID") = sorgusonuc("DEGISIMID").ToString
                    xmalzeme("ALFIYAT") = sorgusonuc("ALFIYAT").ToString
                    xmalzeme("ALFIYATESKI") = sorgusonuc("ALFIYATESKI").ToString
                    xmalzeme("KARORAN") = sorgusonuc("KARORAN").ToString
                    xmalzeme("SATFIYAT") = sorgusonuc("SATFIYAT").ToString
                    xmalzeme("SATFIYATESKI") = sorgusonuc("SATFIYATESKI").ToString
                    xmalzeme("TANIMFIYATPERAKENDE") = sorgusonuc("TANIMFIYATPERAKENDE").ToString
                    xmalzeme("TANIMFIYATTOPTAN") = sorgusonuc("TANIMFIYATTOPTAN").ToString
                    xmalzeme("USERREF") = sorgusonuc("USERREF").ToString
                    dtMalzeme.Tables("Table").Rows.Add(xmalzeme)
                End While
                sorgusonuc.Close()
            End If

            ' Serializes even when no rows were read, giving a table with an empty row array.
            donenDeger = JsonConvert.SerializeObject(dtMalzeme)

        Catch ex As Exception
            ' Only stack traces are logged and returned here, not the exception message, unlike
            ' the other web methods.
            logkayit("(Error) GetAllData: " & Err.GetException().StackTrace.ToString() & Environment.NewLine & ex.StackTrace.ToString())
            donenDeger = "(Error) GetAllData: " & Err.GetException().StackTrace.ToString()
        End Try


        Try
            baglanti.Close()
        Catch
        End Try

        Return donenDeger
    End Function


    ''' <summary>
    ''' Searches up to 100 invoices with TRCODE 1 in a date range, newest first. An optional text is
    ''' matched against the invoice number or the client definition. The data string must contain
    ''' all three markers. They are read outside any inner Try, so a missing marker ends in the
    ''' outer catch and returns an "(Error)" string.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetFatura(ByVal data As String) As String
        Dim donenDeger = ""
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim dtFatura As New DataSet()

            Dim faturasorgu = ""
            Dim faturaaramatexREF = ""
            Dim faturaaramatex = ""
            Dim facturedateT1 = ""
            Dim facturedateT2 = ""
            ' Each value is the text between the first two occurrences of its marker. The two
            ' dates are expected as day-month-year text, because they are combined with times and
            ' compared under the dmy setting.
            faturaaramatex = Split(data, "<faturaaramatex_val>")(1)
            facturedateT1 = Split(data, "<satistop_tarih1_val>")(1)
            facturedateT2 = Split(data, "<satistop_tarih2_val>")(1)


            ' The search clause is added only for a non-empty text, yet @arama is always added
            ' below. An unused parameter does not break the query.
            If faturaaramatex <> "" Then
                faturasorgu = faturasorgu & " AND (FAT.FICHENO LIKE @arama"
                faturasorgu = faturasorgu & " OR FAT.CLIENTREF IN(SELECT LOGICALREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_CLCARD WHERE DEFINITION_ LIKE @arama))"
            End If


            sorgu.Connection = baglanti
            ' DEGISIMID links an invoice to its FIYATDEGISIM record through FISTUR=1 and FISREF
            ' equal to the invoice ref, and is 0 if there is none. In the date filter, the
            ' parameter string is concatenated with a time and then converted implicitly.
            ' "05.03.yyyy" becomes "05.03.yyyy 00:00", read as the 5th of the third month, and the
            ' end bound stops at 23:59 of the end date.
            sorgu.CommandText =
                    "SELECT TOP 100
                                FAT.LOGICALREF AS REF,
                                FAT.FICHENO AS FISNO, 
                                TARIH=CONVERT(varchar,FAT.DATE_,104), 
                                FAT.DOCODE AS BNO, 
                                FAT.TRCODE AS FISTUR, 
                                FAT.NETTOTAL AS TUTAR, 
                                LOGOUSER=(SELECT NAME FROM " & iLOGOdatabase & "..L_CAPIUSER WHERE NR=FAT.CAPIBLOCK_CREATEDBY),
                                DEGISIMID=ISNULL((SELECT TOP 1 ISNULL(ID, 0) AS DEGISIMID FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE  FISTUR=1 AND FISREF=FAT.LOGICALREF),0),
                                CKOD=ISNULL((SELECT CODE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_CLCARD CARIKART WHERE LOGICALREF = FAT.CLIENTREF),''),
                                UNVAN=ISNULL((SELECT DEFINITION_ FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_CLCARD CARIKART WHERE LOGICALREF = FAT.CLIENTREF),'') 
                                FROM " & iLOGOdatabase & ".." & iSORGUFIRMALIDONEMLI & "_INVOICE FAT 
                                WHERE TRCODE IN(1) " & faturasorgu & " AND (FAT.DATE_ >= @tarih1 + ' 00:00' AND FAT.DATE_ <= @tarih2 + ' 23:59')
                                ORDER BY FAT.DATE_ DESC; "
            ' The search text is trimmed and wrapped in % so LIKE matches it anywhere, and the
            ' same pattern is used for the invoice number and the client definition.
            sorgu.Parameters.AddWithValue("@arama", "%" & Trim(faturaaramatex) & "%")
            sorgu.Parameters.AddWithValue("@tarih1", facturedateT1)
            sorgu.Parameters.AddWithValue("@tarih2", facturedateT2)
            ' The full command text is written to Log.txt on every call, not only on errors.
            logkayit("(CommandText): " & sorgu.CommandText)
            ' Unlike FirstLoad, the adapter wraps sorgu itself, so the three parameters just added
            ' are sent with the query.
            Dim da As New SqlDataAdapter(sorgu)
            da.Fill(dtFatura)
            donenDeger = JsonConvert.SerializeObject(dtFatura)
        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            donenDeger = "(Error): " & Err.Description
        End Try

        Try
            baglanti.Close()
        Catch
        End Try

        Return donenDeger
    End Function
    ''' <summary>
    ''' Returns one grid row per material line of a single invoice. The invoice ref comes from the
    ''' &lt;FATREF&gt; marker section. Each line's unit price becomes ALFIYAT, while the history and
    ''' defined-price columns are built as in GetAllData. FATFLAG defaults to "1" for all these
    ''' rows. A missing marker or any query failure returns an "(Error)" string with the stack
    ''' trace.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetFaturaDetay(ByVal data As String) As String
        Dim donenDeger = ""
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            ' Same AYAR read as GetAllData, so the defined prices shown here use the same PRIORITY
            ' and ORDERNR rules.
            Dim sAlisFiyatOncelik = "0"
            Dim sSatisFiyatOncelik = "0"
            Dim sTSatisFiyatOncelik = "0"
            sorgu.Connection = baglanti
            sorgu.CommandText = "SELECT TIP,VALUE FROM " & iSQLdatabase & "..AYAR;"
            sorgusonuc = sorgu.ExecuteReader()
            While (sorgusonuc.Read)
                If sorgusonuc("TIP").ToString = "oncelik" Then
                    sAlisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "siralama" Then
                    sSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "tsiralama" Then
                    sTSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If

            End While
            sorgusonuc.Close()


            ' Same column layout as GetAllData except for KULADI, which this table does not add.
            Dim dtMalzemeFatura As New DataSet()
            dtMalzemeFatura.Tables.Add("Table")
            dtMalzemeFatura.Tables("Table").Columns.Add("FIRMANO", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("ISYR", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("ISYRNO", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("MALZEMEREF", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("MKOD", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("MACK", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("BIRIMREF", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("BIRIM", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("FISTUR", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("FISREF", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("FISNO", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("LINEREF", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("TARIH", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("DEGISIMID", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("ALFIYAT", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("ALFIYATESKI", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("KARORAN", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("SATFIYAT", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("SATFIYATESKI", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("TANIMFIYATPERAKENDE", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("TANIMFIYATTOPTAN", GetType(Double))
            dtMalzemeFatura.Tables("Table").Columns.Add("USERREF", GetType(String))
            dtMalzemeFatura.Tables("Table").Columns.Add("FATFLAG", GetType(String)).DefaultValue = "1"

            Dim itemsref As String = ""
            Dim itemsSIRALAMA As String = ""
            Dim sAlisFiyatOncelik1 As String = ""
            Dim StRef As String = ""

            Dim Fatdetayitemsref = ""
            Dim Fatdetayitemsref1 = ""
            Dim Fatdetayitemsref2 = ""
            Dim Fatdetayitemsref3 = ""
            Dim Fatdetayitemsref4 = ""
            Dim Fatdetayitemsref5 = ""
            Dim itemline As New List(Of String)

            ' The text between the first two <FATREF> markers. An empty value skips the line
            ' query, leaves itemline empty and returns an empty table.
            itemsref = Split(data, "<FATREF>")(1)
            If itemsref <> "" Then
                itemsSIRALAMA = itemsSIRALAMA & " AND INVOICEREF =@fatref "

                sorgu.Connection = baglanti
                ' Lines with LINETYPE=0 of the invoice. The unit price is (LINENET + VATAMNT) /
                ' AMOUNT: net 100 plus VAT 20 over amount 4 gives 30. A line with AMOUNT 0 makes
                ' SQL Server raise a divide-by-zero error, which ends the whole call in the outer
                ' catch. ISNULL only replaces a NULL result.
                sorgu.CommandText = "SELECT LINE.LOGICALREF, LINE.STOCKREF, ISNULL((LINE.LINENET + LINE.VATAMNT) /LINE.AMOUNT,0) AS SONALISBIRIMFIYAT,
                                       FISNO=(SELECT FICHENO FROM " & iLOGOdatabase & ".." & iSORGUFIRMALIDONEMLI & "_INVOICE Where LOGICALREF=LINE.INVOICEREF) 
                                       FROM " & iLOGOdatabase & ".." & iSORGUFIRMALIDONEMLI & "_STLINE LINE Where LINETYPE=0 " & itemsSIRALAMA
                sorgu.Parameters.Clear()
                sorgu.Parameters.AddWithValue("@fatref", itemsref)
                sorgusonuc = sorgu.ExecuteReader()
                While (sorgusonuc.Read)
                    ' Each line is packed as STOCKREF, unit price, line ref and invoice number
                    ' joined by tabs. The loop below reads them back as Split(vbTab) indexes 0 to
                    ' 3, so this order and those indexes must change together.
                    itemline.Add(sorgusonuc("STOCKREF").ToString & vbTab & sorgusonuc("SONALISBIRIMFIYAT").ToString & vbTab & sorgusonuc("LOGICALREF").ToString & vbTab & sorgusonuc("FISNO").ToString)
                End While
                sorgusonuc.Close()
            End If
            ' One query per invoice line, run after the line reader is closed. The same item on
            ' two lines gives two rows, and a line whose item is inactive or has CARDTYPE 22 gives
            ' none.
            For Each p In itemline
                sorgu.Connection = baglanti
                ' The invoice number, line ref, unit price and item ref from the packed line are
                ' spliced in as quoted literals. ALFIYAT therefore arrives as text in the reader's
                ' text form of the computed price, and the Double column converts it on
                ' assignment. FISREF comes from the @fatref parameter.
                sorgu.CommandText =
                    "SELECT 
                                FIRMANO=0,
                                ISYR='',
                                ISYRNO='0',
                                MALZEMEREF=ITEM.LOGICALREF,
                                MKOD=ITEM.CODE,
                                MACK=ITEM.NAME,
                                BIRIMREF=UNIT.LOGICALREF,
                                BIRIM=UNIT.CODE,
                                FISTUR='1',
                                FISREF=@fatref,
                                FISNO='" & p.Split(vbTab)(3) & "',
                                TARIH = ISNULL((SELECT TOP 1 CONVERT(varchar,TARIH,104) + ' ' + CONVERT(varchar,TARIH,8) AS TARIH FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),''),
                                DEGISIMID = ISNULL((SELECT TOP 1 ISNULL(ID, 0) As DEGISIMID FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 And MALZEMEREF=ITEM.LOGICALREF And BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                LINEREF='" & p.Split(vbTab)(2) & "',
                                ALFIYAT='" & p.Split(vbTab)(1) & "',
                                ALFIYATESKI=ISNULL((SELECT TOP 1 ISNULL(ALFIYATESKI,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                KARORAN=ISNULL((SELECT TOP 1 ISNULL(KARORAN,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                SATFIYAT=0,
                                SATFIYATESKI=ISNULL((SELECT TOP 1 ISNULL(SATFIYATESKI,0) FROM " & iSQLdatabase & "..FIYATDEGISIM WHERE DRM=0 AND  MALZEMEREF=ITEM.LOGICALREF AND BIRIMREF=UNIT.LOGICALREF ORDER BY TARIH DESC),0),
                                TANIMFIYATPERAKENDE=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.UOMREF = UNIT.LOGICALREF AND PSATPRC.PRIORITY = '" & sAlisFiyatOncelik & "' AND PSATPRC.ORDERNR = '" & sSatisFiyatOncelik & "' AND CURRENCY=160),0),
                                TANIMFIYATTOPTAN=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.UOMREF = UNIT.LOGICALREF AND PSATPRC.PRIORITY = '" & sAlisFiyatOncelik & "' AND PSATPRC.ORDERNR = '" & sTSatisFiyatOncelik & "' AND CURRENCY=160),0),
                                USERREF=0  
                                FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS ITEM 
                                LEFT OUTER JOIN " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL UNIT ON (ITEM.UNITSETREF = UNIT.UNITSETREF AND MAINUNIT=1) 
                                WHERE ITEM.CARDTYPE<>22 AND ITEM.ACTIVE=0 AND ITEM.LOGICALREF ='" & p.Split(vbTab)(0) & "'"
                sorgu.Parameters.Clear()
                ' Re-added on each pass because the previous pass's parameter was cleared just
                ' before.
                sorgu.Parameters.AddWithValue("@fatref", itemsref)
                sorgusonuc = sorgu.ExecuteReader()
                Dim xmalzeme1 As DataRow
                While (sorgusonuc.Read)
                    xmalzeme1 = dtMalzemeFatura.Tables("Table").NewRow
                    xmalzeme1("FIRMANO") = sorgusonuc("FIRMANO").ToString
                    xmalzeme1("ISYR") = sorgusonuc("ISYR").ToString
                    xmalzeme1("ISYRNO") = sorgusonuc("ISYRNO").ToString
                    xmalzeme1("MALZEMEREF") = sorgusonuc("MALZEMEREF").ToString
                    xmalzeme1("MKOD") = sorgusonuc("MKOD").ToString
                    xmalzeme1("MACK") = sorgusonuc("MACK").ToString
                    xmalzeme1("BIRIMREF") = sorgusonuc("BIRIMREF").ToString
                    xmalzeme1("BIRIM") = sorgusonuc("BIRIM").ToString
                    xmalzeme1("FISTUR") = sorgusonuc("FISTUR").ToString
                    xmalzeme1("FISREF") = sorgusonuc("FISREF").ToString
                    xmalzeme1("FISNO") = sorgusonuc("FISNO").ToString
                    xmalzeme1("LINEREF") = sorgusonuc("LINEREF").ToString
                    xmalzeme1("TARIH") = sorgusonuc("TARIH").ToString
                    xmalzeme1("DEGISIMID") = sorgusonuc("DEGISIMID").ToString
                    xmalzeme1("ALFIYAT") = sorgusonuc("ALFIYAT").ToString
                    xmalzeme1("ALFIYATESKI") = sorgusonuc("ALFIYATESKI").ToString
                    xmalzeme1("KARORAN") = sorgusonuc("KARORAN").ToString
                    xmalzeme1("SATFIYAT") = sorgusonuc("SATFIYAT").ToString
                    xmalzeme1("SATFIYATESKI") = sorgusonuc("SATFIYATESKI").ToString
                    xmalzeme1("TANIMFIYATPERAKENDE") = sorgusonuc("TANIMFIYATPERAKENDE").ToString
                    xmalzeme1("TANIMFIYATTOPTAN") = sorgusonuc("TANIMFIYATTOPTAN").ToString
                    xmalzeme1("USERREF") = sorgusonuc("USERREF").ToString
                    dtMalzemeFatura.Tables("Table").Rows.Add(xmalzeme1)
                End While
                sorgusonuc.Close()
            Next
            ' Rows from all invoice lines accumulate in one table and are serialized once after
            ' the loop.
            donenDeger = JsonConvert.SerializeObject(dtMalzemeFatura)
        Catch ex As Exception
            logkayit("(Error): " & Err.GetException().StackTrace.ToString())
            donenDeger = "(Error): " & Err.GetException().StackTrace.ToString()
        End Try

        Try
            baglanti.Close()
        Catch
        End Try

        Return donenDeger
    End Function
    ''' <summary>
    ''' Searches items for the material picker and returns three result sets. Table holds up to 200
    ''' items with main unit, first stock row and defined price. Table1 holds the firm's warehouses.
    ''' Table2 holds stock per warehouse for items passing the same filter. Both marker sections
    ''' must be present, because they are read outside any inner Try.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function GetMalzeme(ByVal data As String) As String
        Dim donenDeger = ""
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Try
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim sorgusonuc As SqlDataReader
            ' Only the oncelik and siralama values are used in this method. The tsiralama value is
            ' read but not placed in any query here.
            Dim sAlisFiyatOncelik = "0"
            Dim sSatisFiyatOncelik = "0"
            Dim sTSatisFiyatOncelik = "0"

            sorgu.Connection = baglanti
            sorgu.CommandText = "SELECT TIP,VALUE FROM " & iSQLdatabase & "..AYAR;"
            sorgusonuc = sorgu.ExecuteReader()
            While (sorgusonuc.Read)
                If sorgusonuc("TIP").ToString = "oncelik" Then
                    sAlisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "siralama" Then
                    sSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "tsiralama" Then
                    sTSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
            End While
            sorgusonuc.Close()
            Dim dt As New DataSet()
            Dim itemsSIRALAMA As String = ""
            Dim sbarkodlist As String = ""
            Dim sitemssearch As String = ""
            sbarkodlist = Split(data, "<barkodamatex_val>")(1)
            sitemssearch = Split(data, "<Malzemearamatex_val>")(1)
            Dim sitemssearch1 = ""
            Dim saramadeger As String = ""
            ' A barcode takes precedence: when it is set, the text search below is not built at
            ' all.
            If sbarkodlist <> "" Then itemsSIRALAMA = itemsSIRALAMA & " AND ITEM.LOGICALREF =(SELECT TOP 1 ITEMREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITBARCODE WHERE BARCODE=@barkod)"
            If sbarkodlist = "" Then
                If sitemssearch <> "" Then
                    Dim params() As String
                    Dim sExtra1 As String = ""
                    ' With a "*" in the text, spaces are also treated as "*", and the pieces form
                    ' one ordered pattern. "kol*sar" gives the pieces kol and sar, and the pattern
                    ' "%kol%sar%". This matches names containing kol followed later by sar. A
                    ' trailing "*" adds an empty piece and only an extra %.
                    If InStr(sitemssearch, "*") > 0 Then
                        sitemssearch = sitemssearch.Replace(" ", "*")
                        params = sitemssearch.ToString().Split("*")
                        If sitemssearch1 <> "" Then sitemssearch1 = sitemssearch1 & " OR ITEM.#COLUMN# LIKE @arama"
                        If sitemssearch1 = "" Then sitemssearch1 = sitemssearch1 & " AND (ITEM.#COLUMN# LIKE @arama"

                        For Each p In params
                            If sExtra1 = "" Then
                                sExtra1 = sExtra1 & "%" & p & "%"
                            Else
                                sExtra1 = sExtra1 & p & "%"
                            End If

                        Next
                        saramadeger = sExtra1
                    Else
                        If sitemssearch1 <> "" Then sitemssearch1 = sitemssearch1 & " OR ITEM.#COLUMN# LIKE @arama"
                        If sitemssearch1 = "" Then sitemssearch1 = sitemssearch1 & " AND (ITEM.#COLUMN# LIKE @arama"
                        ' Without "*" the trimmed text is matched anywhere: "vida" becomes
                        ' "%vida%".
                        saramadeger = "%" & Trim(sitemssearch) & "%"
                    End If


                    If sitemssearch1 <> "" Then sitemssearch1 = sitemssearch1 & ")"
                    ' Turns the template into name-or-code matching. The NAME copy loses its
                    ' closing parenthesis, and the CODE copy has "AND (" replaced by "OR ".
                    ' Together they give " AND (ITEM.NAME LIKE @arama OR ITEM.CODE LIKE @arama)",
                    ' which uses one pattern for both columns.
                    itemsSIRALAMA = sitemssearch1.Replace("#COLUMN#", "NAME").TrimEnd(")"c) & sitemssearch1.Replace("#COLUMN#", "CODE").Replace("AND (", "OR ")
                End If
            End If


            sorgu.Connection = baglanti
            ' The filter text is inserted twice: once in the item query and once in the stock
            ' query's subquery. So @barkod and @arama appear in several places but carry one value
            ' each. The stock rows come from iSORGUFIRMALIDONEMLIWIEV, and the warehouses are
            ' filtered by the firm number text from setting.ini.
            sorgu.CommandText =
                    "SELECT TOP 200 
                                ITEM.LOGICALREF AS REF,
                                ITEM.CODE AS MKOD,
                                ITEM.NAME AS MACK,
                                ITEM.NAME3 AS MACK2,
                                BIRIM=(SELECT TOP 1 NAME FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL WHERE UNITSETREF = ITEM.UNITSETREF AND MAINUNIT='1'),
                                FSTOK=(SELECT TOP 1 ISNULL(ONHAND,0) AS FILITOPLAM FROM " & iLOGOdatabase & ".." & iSORGUFIRMALIDONEMLIWIEV & "_GNTOTST TOPLAM WHERE STOCKREF=ITEM.LOGICALREF),
                                FIYAT=ISNULL((SELECT TOP 1 ISNULL(PSATPRC.PRICE,0) AS PSATPRCPRICE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST PSATPRC WHERE PSATPRC.CARDREF= ITEM.LOGICALREF AND PSATPRC.PTYPE ='2' AND PSATPRC.ACTIVE = 0 AND PSATPRC.PRIORITY = '" & sAlisFiyatOncelik & "' AND PSATPRC.ORDERNR = '" & sSatisFiyatOncelik & "' AND PSATPRC.UOMREF =(SELECT TOP 1 LOGICALREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL WHERE UNITSETREF = ITEM.UNITSETREF AND MAINUNIT='1')),0) 
                                FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS ITEM  WHERE ITEM.ACTIVE='0' AND ITEM.CARDTYPE<>'22' " & itemsSIRALAMA & ";
                                
            SELECT NR,NAME FROM " & iLOGOdatabase & "..L_CAPIWHOUSE WHERE FIRMNR = '" & iFIRMANO & "';

            SELECT ISNULL(ONHAND, 0) AS ONHAND,STOCKREF,INVENNO 
            FROM " & iLOGOdatabase & ".." & iSORGUFIRMALIDONEMLIWIEV & "_GNTOTST GNTOT WHERE STOCKREF IN(SELECT TOP 200 LOGICALREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS ITEM  WHERE ITEM.ACTIVE='0' AND ITEM.CARDTYPE<>'22' " & itemsSIRALAMA & ")"
            ' Both parameters are always added, even if the filter text does not use them, so the
            ' batch text can change without changing these lines.
            sorgu.Parameters.AddWithValue("@barkod", sbarkodlist)
            sorgu.Parameters.AddWithValue("@arama", saramadeger)

            Dim da As New SqlDataAdapter(sorgu)
            da.Fill(dt)
            donenDeger = JsonConvert.SerializeObject(dt)
        Catch ex As Exception
            logkayit("(Error): " & Err.Description)
            donenDeger = "(Error): " & Err.Description
        End Try

        Try
            baglanti.Close()
        Catch
        End Try

        Return donenDeger
    End Function

    ''' <summary>
    ''' Saves edited prices for every row in the "data" array of the JSON in data. For each row, it
    ''' updates or creates one PTYPE 1 and one PTYPE 2 _PRCLIST row, then closes the old
    ''' FIYATDEGISIM record and inserts a new one. All of it runs inside one T-SQL transaction on a
    ''' single connection. Any failure sets sonuc to 1, which turns the final COMMIT into a ROLLBACK
    ''' and the result into an error message.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function FiyatKaydet(ByVal data As String) As String
        Dim donenDeger = ""
        ' Error flag for the whole batch. Inner catches set it and continue with later steps, so a
        ' single failed row still rolls back every row.
        Dim sonuc = 0
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") + "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") + "\setting.ini")




        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                'SQL BAGLI
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()

            Else
                logkayit("Sql Bağlanmadı")
            End If
            Dim sAlisFiyatOncelik As String = "0"
            Dim sSatisFiyatOncelik As String = "0"
            Dim sTSatisFiyatOncelik As String = "0"

            sorgu.Connection = baglanti
            sorgu.CommandText = "SELECT TIP,VALUE FROM " & iSQLdatabase & "..AYAR;"
            sorgusonuc = sorgu.ExecuteReader()
            While (sorgusonuc.Read)
                If sorgusonuc("TIP").ToString = "oncelik" Then
                    sAlisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "siralama" Then
                    sSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If
                If sorgusonuc("TIP").ToString = "tsiralama" Then
                    sTSatisFiyatOncelik = sorgusonuc("VALUE").ToString
                End If

            End While
            sorgusonuc.Close()


            ' Timestamp text in dd.MM.yyyy HH:mm form, read under the dmy session setting. It is
            ' taken once per call, so every row saved by one request gets the same value.
            Dim sTarih = Now.Day.ToString("00") & "." & Now.Month.ToString("00") & "." & Now.Year & " " & Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00")

            Dim sorguesnek As String = ""
            ' Declared outside the row loop, so a row whose KULADI matches no user keeps the ID
            ' found for the previous row, or "0" for the first.
            Dim sKullaniciid = "0"
            Dim d As JObject = Nothing
            sorgu.Connection = baglanti
            ' The transaction is opened with T-SQL on the session instead of
            ' SqlConnection.BeginTransaction. Later commands on this connection join it without
            ' setting sorgu.Transaction, and it must be ended by the COMMIT or ROLLBACK text at
            ' the end of the method.
            sorgu.CommandText = "SET TRANSACTION ISOLATION LEVEL READ COMMITTED BEGIN TRANSACTION"
            sorgu.ExecuteNonQuery()
            ' Parsing happens after the transaction opens. Malformed JSON, or a missing "data"
            ' array, ends in the outer catch and is rolled back.
            d = JObject.Parse(data)
            For Each kayit In d("data")

                ' Rows are written only when both prices are above zero. A row with ALFIYAT "0" is
                ' skipped entirely: no price-list change and no history record. A price text that
                ' cannot convert to a number throws into the outer catch.
                If rakamduzelt(kayit("ALFIYAT").ToString) > 0 And rakamduzelt(kayit("SATFIYAT").ToString) > 0 Then

                    Dim sorgulistesi As String = ""
                    sorguesnek = ""
                    Dim ALISLOGICALREF As Integer = 0
                    sorgu.Connection = baglanti
                    ' Looks up the PTYPE 1 row in the fixed 0/0 PRIORITY/ORDERNR slot for this
                    ' item and unit. The last matching row read wins, and 0 means none exists.
                    sorgu.CommandText = "SELECT * FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST Where 
                                            PTYPE =1 AND ACTIVE=0 
                                            AND PRIORITY='0' 
                                            AND ORDERNR='0' 
                                            AND CARDREF=@malzemeref 
                                            AND UOMREF=@birimref 
                                            "
                    sorgu.Parameters.Clear()
                    sorgu.Parameters.AddWithValue("@malzemeref", kayit("MALZEMEREF").ToString())
                    sorgu.Parameters.AddWithValue("@birimref", kayit("BIRIMREF").ToString())
                    sorgusonuc = sorgu.ExecuteReader()
                    While (sorgusonuc.Read)
                        ALISLOGICALREF = sorgusonuc("LOGICALREF")
                    End While
                    sorgusonuc.Close()

                    Dim SATISLOGICALREF As Integer = 0
                    Dim SATISEXTACCESSFLAGS As Integer = 0
                    sorgu.Connection = baglanti
                    ' Looks up the PTYPE 2 row in the slot configured in AYAR. This is the same
                    ' slot that GetAllData reads for TANIMFIYATPERAKENDE.
                    sorgu.CommandText = "SELECT * FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST Where 
                                            PTYPE=2 AND ACTIVE=0 
                                            AND PRIORITY='" & sAlisFiyatOncelik & "' 
                                            AND ORDERNR='" & sSatisFiyatOncelik & "' 
                                            AND CARDREF=@malzemeref 
                                            AND UOMREF=@birimref 
                                            "
                    sorgu.Parameters.Clear()
                    sorgu.Parameters.AddWithValue("@malzemeref", kayit("MALZEMEREF").ToString())
                    sorgu.Parameters.AddWithValue("@birimref", kayit("BIRIMREF").ToString())
                    sorgusonuc = sorgu.ExecuteReader()
                    While (sorgusonuc.Read)
                        SATISLOGICALREF = sorgusonuc("LOGICALREF")
                        SATISEXTACCESSFLAGS = sorgusonuc("EXTACCESSFLAGS")
                    End While
                    sorgusonuc.Close()
                    ' Forces the lowest bit of the flags on: 2 becomes 3, and 5 stays 5. The
                    ' result is only written back when an existing row is updated.
                    If SATISEXTACCESSFLAGS Mod 2 = 0 Then
                        SATISEXTACCESSFLAGS = SATISEXTACCESSFLAGS + 1
                    Else
                    End If

                    sorgu.Connection = baglanti
                    ' Resolves KULADI to a user ID from KULLANICI. The ID is stored in the new
                    ' FIYATDEGISIM record.
                    sorgu.CommandText = "SELECT ID FROM " & iSQLdatabase & "..KULLANICI WHERE ADI=@kuladi"
                    sorgu.Parameters.Clear()
                    sorgu.Parameters.AddWithValue("@kuladi", kayit("KULADI").ToString())
                    sorgusonuc = sorgu.ExecuteReader()
                    While (sorgusonuc.Read)
                        sKullaniciid = sorgusonuc("ID").ToString()
                    End While
                    sorgusonuc.Close()

                    Dim ALISREF As Integer = 0
                    sorgu.Connection = baglanti
                    ' Finds a PTYPE 1 row that carries this item's generated code but sits outside
                    ' the 0/0 slot. It is deleted before writing to the 0/0 slot. The earlier
                    ' lookup only covers that slot, so the deleted row is never the one updated
                    ' below. If several rows match, only the last one read is deleted.
                    sorgu.CommandText = "SELECT * FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST Where 
                                            PTYPE=1 AND CODE=@fiyatkodu
                                            AND (PRIORITY<>'0' OR ORDERNR<>'0')
                                            "
                    sorgu.Parameters.Clear()
                    sorgu.Parameters.AddWithValue("@fiyatkodu", "RPOSPRKAL" & kayit("MALZEMEREF").ToString())
                    sorgusonuc = sorgu.ExecuteReader()
                    While (sorgusonuc.Read)
                        ALISREF = sorgusonuc("LOGICALREF")
                    End While
                    sorgusonuc.Close()
                    If ALISREF > 0 Then
                        Try
                            sorgu.Connection = baglanti
                            sorgu.CommandText = "DELETE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST WHERE LOGICALREF='" & ALISREF & "'"
                            sorgu.ExecuteNonQuery()

                        Catch ex As Exception
                            sonuc = 1
                        End Try
                    End If
                    Dim SATISREF As Integer = 0
                    sorgu.Connection = baglanti
                    ' Same cleanup for PTYPE 2. If the AYAR priority or order changes, a row left
                    ' in the old slot under this item's code is removed before the price is
                    ' written to the current slot.
                    sorgu.CommandText = "SELECT * FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST Where 
                                            PTYPE=2 AND CODE=@fiyatkodu
                                            AND (PRIORITY<>'" & sAlisFiyatOncelik & "' OR ORDERNR<>'" & sSatisFiyatOncelik & "')
                                            "
                    sorgu.Parameters.Clear()
                    sorgu.Parameters.AddWithValue("@fiyatkodu", "RPOSPRKSAT" & kayit("MALZEMEREF").ToString())
                    sorgusonuc = sorgu.ExecuteReader()
                    While (sorgusonuc.Read)
                        SATISREF = sorgusonuc("LOGICALREF")
                    End While
                    sorgusonuc.Close()
                    If SATISREF > 0 Then
                        Try
                            sorgu.Connection = baglanti
                            sorgu.CommandText = "DELETE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST WHERE LOGICALREF='" & SATISREF & "'"
                            sorgu.ExecuteNonQuery()

                        Catch ex As Exception
                            sonuc = 1
                        End Try
                    End If




                    ' An existing row is updated in place: price, INCVAT set to 1, and the
                    ' modification date and time fields. The price is sent as the normalized text
                    ' from rakamduzelt, which SQL Server converts with "." as the decimal
                    ' separator.
                    If ALISLOGICALREF > 0 Then
                        Try
                            sorguesnek = sorguesnek & " UPDATE " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST SET INCVAT='1', PRICE=@fiyat, CAPIBLOCK_MODIFIEDDATE='" & sTarih & "', CAPIBLOCK_MODIFIEDHOUR='" & Now.Hour & "', CAPIBLOCK_MODIFIEDMIN='" & Now.Minute & "', CAPIBLOCK_MODIFIEDSEC='" & Now.Second & "' " &
                " WHERE LOGICALREF='" & ALISLOGICALREF & "'; "
                            sorgu.Connection = baglanti
                            sorgu.CommandText = sorguesnek
                            sorgu.Parameters.Clear()
                            sorgu.Parameters.AddWithValue("@fiyat", rakamduzelt(kayit("ALFIYAT").ToString()))
                            sorgu.ExecuteNonQuery()
                            sorguesnek = ""
                        Catch ex As Exception
                            sonuc = 1
                        End Try
                        sorguesnek = ""
                    Else
                        Try
                            ' With no existing row, the malzemefiyat resource text is filled by
                            ' replacing its placeholders. ONCELIK and SIRALAMA are set to 0 so
                            ' that the next save finds this row through the 0/0 lookup above. Refs
                            ' pass through tamsayimetni, so anything other than an integer throws
                            ' and rolls the batch back. The price passes through rakamduzelt and
                            ' then ondalikmetni: "1.234,50" becomes "1234.50".
                            Dim sorgucekcopy = My.Resources.malzemefiyat
                            sorgucekcopy = Replace(sorgucekcopy, "<VERITABANI>", iLOGOdatabase)
                            sorgucekcopy = Replace(sorgucekcopy, "<FIRMA>", iSORGUFIRMALI)
                            sorgucekcopy = Replace(sorgucekcopy, "<ITEMREF>", tamsayimetni(kayit("MALZEMEREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<BIRIMFIYAT>", ondalikmetni(rakamduzelt(kayit("ALFIYAT").ToString())))
                            sorgucekcopy = Replace(sorgucekcopy, "<BIRIMREF>", tamsayimetni(kayit("BIRIMREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<KDVDAHIL>", "1")
                            sorgucekcopy = Replace(sorgucekcopy, "<CURRENCY>", "160")
                            sorgucekcopy = Replace(sorgucekcopy, "<ONCELIK>", "0")
                            sorgucekcopy = Replace(sorgucekcopy, "<PTYPE>", "1")

                            ' The new row's validity runs from 01.01 to 31.12 of the current year,
                            ' written as day-month-year text.
                            sorgucekcopy = Replace(sorgucekcopy, "<BEGDATE>", "01.01." & Now.Year)
                            sorgucekcopy = Replace(sorgucekcopy, "<ENDDATE>", "31.12." & Now.Year)
                            sorgucekcopy = Replace(sorgucekcopy, "<KULLANICINO>", "1")
                            sorgucekcopy = Replace(sorgucekcopy, "<TARIH>", sTarih)
                            sorgucekcopy = Replace(sorgucekcopy, "<SAAT>", Now.Hour)
                            sorgucekcopy = Replace(sorgucekcopy, "<DAKIKA>", Now.Minute)
                            sorgucekcopy = Replace(sorgucekcopy, "<SANIYE>", Now.Second)

                            sorgucekcopy = Replace(sorgucekcopy, "<FIYATKODU>", "RPOSPRKAL" & tamsayimetni(kayit("MALZEMEREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<SIRALAMA>", "0")
                            sorgucekcopy = Replace(sorgucekcopy, "<FIYATACK>", "Velmerix")
                            sorgucekcopy = Replace(sorgucekcopy, "<EXTACCESSFLAGS>", "3")


                            sorguesnek = sorguesnek & sorgucekcopy & "; "
                            sorgu.Connection = baglanti
                            sorgu.CommandText = sorguesnek
                            sorgu.Parameters.Clear()
                            sorgu.ExecuteNonQuery()
                            sorguesnek = ""
                        Catch ex As Exception
                            sonuc = 1
                        End Try
                        sorguesnek = ""
                    End If
                    sorguesnek = ""


                    If SATISLOGICALREF > 0 Then
                        Try
                            sorguesnek = sorguesnek & " UPDATE " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_PRCLIST SET PRICE=@fiyat , EXTACCESSFLAGS='" & SATISEXTACCESSFLAGS & "' , CAPIBLOCK_MODIFIEDDATE='" & sTarih & "', CAPIBLOCK_MODIFIEDHOUR='" & Now.Hour & "', CAPIBLOCK_MODIFIEDMIN='" & Now.Minute & "', CAPIBLOCK_MODIFIEDSEC='" & Now.Second & "' " &
                "WHERE LOGICALREF='" & SATISLOGICALREF & "'; "
                            sorgu.Connection = baglanti
                            sorgu.CommandText = sorguesnek
                            sorgu.Parameters.Clear()
                            sorgu.Parameters.AddWithValue("@fiyat", rakamduzelt(kayit("SATFIYAT").ToString()))
                            sorgu.ExecuteNonQuery()
                            sorguesnek = ""
                        Catch ex As Exception
                            sonuc = 1
                        End Try
                        sorguesnek = ""
                    Else
                        Try
                            ' The PTYPE 2 row is created in the AYAR slot, with oncelik as ONCELIK
                            ' and siralama as SIRALAMA. This matches the lookup at the start of
                            ' the row, and later saves update this row instead of inserting again.
                            Dim sorgucekcopy = My.Resources.malzemefiyat
                            sorgucekcopy = Replace(sorgucekcopy, "<VERITABANI>", iLOGOdatabase)
                            sorgucekcopy = Replace(sorgucekcopy, "<FIRMA>", iSORGUFIRMALI)
                            sorgucekcopy = Replace(sorgucekcopy, "<ITEMREF>", tamsayimetni(kayit("MALZEMEREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<BIRIMFIYAT>", ondalikmetni(rakamduzelt(kayit("SATFIYAT").ToString())))
                            sorgucekcopy = Replace(sorgucekcopy, "<BIRIMREF>", tamsayimetni(kayit("BIRIMREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<KDVDAHIL>", "1")
                            sorgucekcopy = Replace(sorgucekcopy, "<CURRENCY>", "160")
                            sorgucekcopy = Replace(sorgucekcopy, "<ONCELIK>", sAlisFiyatOncelik)
                            sorgucekcopy = Replace(sorgucekcopy, "<PTYPE>", "2")

                            sorgucekcopy = Replace(sorgucekcopy, "<BEGDATE>", "01.01." & Now.Year)
                            sorgucekcopy = Replace(sorgucekcopy, "<ENDDATE>", "31.12." & Now.Year)
                            sorgucekcopy = Replace(sorgucekcopy, "<KULLANICINO>", "1")
                            sorgucekcopy = Replace(sorgucekcopy, "<TARIH>", sTarih)
                            sorgucekcopy = Replace(sorgucekcopy, "<SAAT>", Now.Hour)
                            sorgucekcopy = Replace(sorgucekcopy, "<DAKIKA>", Now.Minute)
                            sorgucekcopy = Replace(sorgucekcopy, "<SANIYE>", Now.Second)

                            sorgucekcopy = Replace(sorgucekcopy, "<FIYATKODU>", "RPOSPRKSAT" & tamsayimetni(kayit("MALZEMEREF").ToString()))
                            sorgucekcopy = Replace(sorgucekcopy, "<SIRALAMA>", sSatisFiyatOncelik)
                            sorgucekcopy = Replace(sorgucekcopy, "<FIYATACK>", "Velmerix")
                            sorgucekcopy = Replace(sorgucekcopy, "<EXTACCESSFLAGS>", "3")

                            sorguesnek = sorguesnek & sorgucekcopy & "; "
                            sorgu.Connection = baglanti
                            sorgu.CommandText = sorguesnek
                            sorgu.Parameters.Clear()
                            sorgu.ExecuteNonQuery()
                            sorguesnek = ""
                        Catch ex As Exception
                            sonuc = 1
                        End Try
                        sorguesnek = ""
                    End If
                    sorguesnek = ""

                    Try
                        ' The old history record, identified by the DEGISIMID from the client, is
                        ' closed with DRM 1 before the new one is inserted. GetAllData shows the
                        ' newest DRM=0 record, so the new values appear on the next load. A
                        ' DEGISIMID of 0 matches no record, and only the insert has an effect.
                        sorguesnek = sorguesnek & " UPDATE " & iSQLdatabase & "..FIYATDEGISIM SET DRM ='1' WHERE ID=@degisimid; "
                        ' The VALUES list has no column list, so it depends on the table's column
                        ' order. That order must match the INSERT in KayitlariAl. @alfiyat and
                        ' @satfiyat each fill two consecutive positions, so the saved price is
                        ' also stored in the position GetAllData reads back as ALFIYATESKI.
                        sorguesnek = sorguesnek & " INSERT INTO " & iSQLdatabase & "..FIYATDEGISIM VALUES ('0'
                                                                               ,'" & sTarih & "'
                                                                               ,@firmano
                                                                               ,@fistur
                                                                               ,@fisref
                                                                               ,@fisno
                                                                               ,@lineref
                                                                               ,@isyr
                                                                               ,@isyrno
                                                                               ,@malzemeref
                                                                               ,@birimref
                                                                               ,@birim
                                                                               ,@alfiyat
                                                                               ,@alfiyat
                                                                               ,@karoran
                                                                               ,@satfiyat
                                                                               ,@satfiyat
                                                                               ,'" & sKullaniciid & "'); "
                        sorgu.Connection = baglanti
                        sorgu.CommandText = sorguesnek
                        sorgu.Parameters.Clear()
                        sorgu.Parameters.AddWithValue("@degisimid", kayit("DEGISIMID").ToString())
                        sorgu.Parameters.AddWithValue("@firmano", kayit("FIRMANO").ToString())
                        sorgu.Parameters.AddWithValue("@fistur", kayit("FISTUR").ToString())
                        sorgu.Parameters.AddWithValue("@fisref", kayit("FISREF").ToString())
                        sorgu.Parameters.AddWithValue("@fisno", kayit("FISNO").ToString())
                        sorgu.Parameters.AddWithValue("@lineref", kayit("LINEREF").ToString())
                        sorgu.Parameters.AddWithValue("@isyr", kayit("ISYR").ToString())
                        sorgu.Parameters.AddWithValue("@isyrno", kayit("ISYRNO").ToString())
                        sorgu.Parameters.AddWithValue("@malzemeref", kayit("MALZEMEREF").ToString())
                        sorgu.Parameters.AddWithValue("@birimref", kayit("BIRIMREF").ToString())
                        sorgu.Parameters.AddWithValue("@birim", kayit("BIRIM").ToString())
                        sorgu.Parameters.AddWithValue("@alfiyat", rakamduzelt(kayit("ALFIYAT").ToString()))
                        sorgu.Parameters.AddWithValue("@karoran", rakamduzelt(kayit("KARORAN").ToString()))
                        sorgu.Parameters.AddWithValue("@satfiyat", rakamduzelt(kayit("SATFIYAT").ToString()))
                        sorgu.ExecuteNonQuery()
                        sorguesnek = ""
                    Catch ex As Exception
                        sonuc = 1
                    End Try

                End If
            Next kayit
            ' Set even when an inner step failed. The rollback branch below replaces it with the
            ' error text.
            donenDeger = "ok"

        Catch ex As Exception
            sonuc = 1
        End Try
        ' Clears the last row's parameters so the COMMIT or ROLLBACK text runs alone. This runs
        ' after the outer Try, so a COMMIT that throws is not caught here and propagates to the
        ' caller.
        sorgu.Parameters.Clear()
        If sonuc = 0 Then
            sorgu.Connection = baglanti
            sorgu.CommandText = "COMMIT TRANSACTION"
            sorgu.ExecuteNonQuery()
        Else
            sorgu.Connection = baglanti
            ' Any failure undoes every row of the request, including rows that had already been
            ' written successfully. A failing ROLLBACK, for example because the connection never
            ' opened, is swallowed.
            donenDeger = "(Error): Fiyatlar kaydedilemedi, işlem geri alındı."
            sorgu.CommandText = "ROLLBACK TRANSACTION"
            Try
                sorgu.ExecuteNonQuery()
            Catch
            End Try
        End If
        Try
            baglanti.Close()
        Catch
        End Try


        Return donenDeger
    End Function



    ''' <summary>
    ''' Rebuilds FIYATDEGISIM from scratch. It deletes every row and inserts one per row with
    ''' LISTPRICE above zero from the _PRCLIST table whose prefix uses LK_ in place of LG_. Both
    ''' steps run in one SqlConnection transaction. The data argument is not read.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function KayitlariAl(ByVal data As String) As String
        Dim sDonen = ""
        Dim iSQLServeradesi As String = ReadINI("SQL", "server", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullaniciadi As String = ReadINI("SQL", "user", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLkullanicisifresi As String = ReadINI("SQL", "password", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSQLdatabase As String = ReadINI("SQL", "database", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOdatabase As String = ReadINI("SQL", "logodatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iLOGOmaindatabase As String = ReadINI("SQL", "logomaindatabase", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iFIRMANO As String = ReadINI("SQL", "firmano", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALI As String = ReadINI("SQL", "sorgufirmali", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLI As String = ReadINI("SQL", "sorgufirmalidonemli", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim iSORGUFIRMALIDONEMLIWIEV As String = ReadINI("SQL", "sorgufirmalidonemliwiev", HttpContext.Current.Server.MapPath("~") & "\setting.ini")
        Dim baglanti As New SqlConnection
        Dim sorgu As New SqlCommand
        Dim sorgusonuc As SqlDataReader
        Try
            baglanti.ConnectionString = "Server=" & iSQLServeradesi & ";Database=" & iSQLdatabase & ";User ID=" & iSQLkullaniciadi & ";Password=" & iSQLkullanicisifresi
            baglanti.Open()
            Dim baglanti_kontrol As Boolean = False
            If baglanti.State = ConnectionState.Open Then
                baglanti_kontrol = True
                sorgu.Connection = baglanti
                sorgu.CommandText = "Set DateFormat dmy"
                sorgu.ExecuteNonQuery()
            Else
                logkayit("Sql Bağlanmadı")
            End If

            '-------------------------------------------------------------------------------------------------------------------Fiyatlari Listele
            Dim dt As New DataSet()

            sorgu.Connection = baglanti
            ' The main unit ref and code are found through the item's unit set. An item without a
            ' MAINUNIT=1 unit gives NULL, which is inserted below as empty text.
            sorgu.CommandText =
                "SELECT 
                                        PRC.LOGICALREF,
                                        PRC.FIRMNR AS FIRMNO ,
                                        PRC.OFFICECODE AS ISYERINO,
                                        PRC.STREF AS STREF,
                                        PRC.LISTPRICE AS ALISFIYAT,
                                        PRC.BUYPRICE AS SATISFIYAT,
                                        PRC.OLDLISTPRICE AS ESKIALISFIYAT ,
                                        PRC.OLDBUYPRICE AS ESKISATISFIYAT ,
                                        PRC.GAINMARGIN AS KARORAN,
                                        PRC.RECDATE AS TARIH,
                                        BIRIMREF=(SELECT LOGICALREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL WHERE MAINUNIT='1' AND UNITSETREF =(SELECT UNITSETREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS WHERE LOGICALREF= PRC.STREF)),
                                        BIRIM=(SELECT CODE FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_UNITSETL WHERE MAINUNIT='1' AND UNITSETREF =(SELECT UNITSETREF FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI & "_ITEMS WHERE LOGICALREF= PRC.STREF)) 
                                        FROM " & iLOGOdatabase & ".." & iSORGUFIRMALI.Replace("LG_", "LK_") & "_PRCLIST PRC  WHERE PRC.LISTPRICE>0 "

            ' The adapter fills the DataSet before the transaction starts. Commands run after
            ' BeginTransaction must have their Transaction property set, which the adapter's own
            ' command would not have.
            Dim da As New SqlDataAdapter(sorgu.CommandText, baglanti)
            da.Fill(dt)

            Dim TARIH As String = Now.Day.ToString("00") & "." & Now.Month.ToString("00") & "." & Now.Year & " " & Now.Hour.ToString("00") & ":" & Now.Minute.ToString("00")
            sorgu.Connection = baglanti
            ' A local transaction started through SqlConnection, so SqlClient requires
            ' sorgu.Transaction to be set for each command that follows. If any insert fails, the
            ' catch skips Commit. Closing the connection then rolls the pending transaction back,
            ' and the table keeps its old rows.
            sorgu.Transaction = baglanti.BeginTransaction()
            sorgu.CommandText = "DELETE FROM " & iSQLdatabase & "..FIYATDEGISIM"
            sorgu.ExecuteNonQuery()
            For Each row As DataRow In dt.Tables(0).Rows
                sorgu.Connection = baglanti
                ' Values are spliced as quoted literals in the same positional order as the
                ' FiyatKaydet insert. PRC.LOGICALREF lands where that insert puts @fisno, and the
                ' user position gets '0'. Prices go through rakamduzelt so that "12,5" is sent as
                ' '12.5'. TARIH is the DateTime's text form under the server culture, read back
                ' under the dmy setting.
                sorgu.CommandText =
                    "INSERT INTO " & iSQLdatabase & "..FIYATDEGISIM VALUES ('0'
                                                                                       ,'" & row("TARIH").ToString() & "'
                                                                                       ,'" & row("FIRMNO").ToString() & "'
                                                                                       ,'0'
                                                                                       ,'0'
                                                                                       ,'" & row("LOGICALREF").ToString() & "'
                                                                                       ,'0'
                                                                                       ,''
                                                                                       ,'" & row("ISYERINO").ToString() & "'
                                                                                       ,'" & row("STREF").ToString() & "'
                                                                                       ,'" & row("BIRIMREF").ToString() & "'
                                                                                       ,'" & row("BIRIM").ToString() & "'
                                                                                       ,'" & rakamduzelt(row("ALISFIYAT").ToString()) & "'
                                                                                       ,'" & rakamduzelt(row("ESKIALISFIYAT").ToString()) & "'
                                                                                       ,'" & rakamduzelt(row("KARORAN").ToString()) & "'
                                                                                       ,'" & rakamduzelt(row("SATISFIYAT").ToString()) & "'
                                                                                       ,'" & rakamduzelt(row("ESKISATISFIYAT").ToString()) & "'
                                                                                       ,'0'); "
                sorgu.ExecuteNonQuery()

            Next
            ' Commit happens only after the delete and every insert succeeded.
            sorgu.Transaction.Commit()
            sDonen = "ok"
        Catch ex As Exception
            logkayit("(Error): " & Err.GetException().StackTrace.ToString())
            sDonen = "(Error): " & Err.GetException().StackTrace.ToString()
        End Try

        Try
            baglanti.Close()
        Catch
        End Try

        Return sDonen
    End Function

    ''' <summary>
    ''' Normalizes number text to use "." as the decimal separator by counting dots and commas. One
    ''' dot and one comma: the dot is removed and the comma becomes a dot, so "1.234,56" becomes
    ''' "1234.56". Only one comma: it becomes a dot, so "12,5" becomes "12.5". Any other mix is
    ''' returned unchanged, such as "12.5" or "1.234.567,8". Callers then send the result to SQL
    ''' Server, which converts number text with "." as the decimal separator.
    ''' </summary>
    Public Shared Function rakamduzelt(ByVal rakam As String) As String
        rakamduzelt = "0"
        Dim parcalar() As String
        Dim virgul = 0
        Dim nokta = 0
        Try
            rakamduzelt = rakam
        Catch
        End Try
        Try
            ' Split yields one more piece than there are separators, so Length - 1 is the count:
            ' "1.234,5" split on "." gives two pieces, one dot.
            parcalar = rakamduzelt.Split(".")
            nokta = parcalar.Length - 1
        Catch
            nokta = 0
        End Try

        Try
            parcalar = rakamduzelt.Split(",")
            virgul = parcalar.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            If nokta = 1 And virgul = 1 Then
                rakamduzelt = Replace(rakamduzelt, ".", "")
                rakamduzelt = Replace(rakamduzelt, ",", ".")
            Else
                If nokta = 0 And virgul = 1 Then
                    rakamduzelt = Replace(rakamduzelt, ",", ".")
                End If
            End If
        Catch
            rakamduzelt = "0"
        End Try
    End Function
    ''' <summary>
    ''' Same counting and replacement rules as rakamduzelt, giving the same result for the same
    ''' input.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        rakamvn = "0"
        Dim parcalar() As String
        Dim virgul = 0
        Dim nokta = 0
        Try
            rakamvn = rakam
        Catch
        End Try
        Try
            parcalar = rakamvn.Split(".")
            nokta = parcalar.Length - 1
        Catch
            nokta = 0
        End Try

        Try
            parcalar = rakamvn.Split(",")
            virgul = parcalar.Length - 1
        Catch
            virgul = 0
        End Try
        Try
            If nokta = 1 And virgul = 1 Then
                rakamvn = Replace(rakamvn, ".", "")
                rakamvn = Replace(rakamvn, ",", ".")
            Else
                If nokta = 0 And virgul = 1 Then
                    rakamvn = Replace(rakamvn, ",", ".")
                End If
            End If
        Catch
            rakamvn = "0"
        End Try
    End Function

    ''' <summary>
    ''' Accepts only integer text in the Int32 range, with optional surrounding spaces and sign, and
    ''' returns its invariant form: " 007" becomes "7". Anything else, such as "12a", throws
    ''' FormatException or OverflowException. FiyatKaydet relies on this to stop the row before a
    ''' ref is placed in the SQL text.
    ''' </summary>
    Private Shared Function tamsayimetni(ByVal deger As String) As String
        Return Integer.Parse(deger.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, where "," groups thousands and "." marks decimals, and
    ''' returns invariant text. "1,234.50" becomes "1234.50", because Decimal keeps trailing zeros.
    ''' Text in comma-decimal form must pass through rakamduzelt first, or "12,5" would be read as
    ''' 125.
    ''' </summary>
    Private Shared Function ondalikmetni(ByVal deger As String) As String
        Return Decimal.Parse(deger.Trim(), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    'Ilgili Bölümle ilgili içeriği okur
    Public Shared Function ReadINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iFileName As String)
        ' Calls the Windows GetPrivateProfileString API with "" as the default and a
        ' 1024-character buffer, so a missing file, section or key returns "" and longer values
        ' are cut to the buffer. The function has no As clause, so it returns Object. Callers that
        ' assign the result to String rely on implicit conversion.
        Try
            Dim iReturnLength As Integer
            Dim iBuffer As New System.Text.StringBuilder(1024)
            iReturnLength = GetPrivateProfileString(iSection, iKeyName, "", iBuffer, iBuffer.Capacity, iFileName)
            Return iBuffer.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function

    'Ilgili Bölüm/ Ilgili anahtarın içeriğini günceller
    Public Shared Sub WriteINI(ByVal iSection As String, ByVal iKeyName As String, ByVal iNewString As String, ByVal iFileName As String)
        ' The Windows call creates the file, section or key as needed. Its return value is stored
        ' but never checked, and exceptions are swallowed, so a failed write is silent.
        Try
            Dim iTemp As String
            iTemp = WritePrivateProfileString(iSection, iKeyName, iNewString, iFileName)
        Catch
            'Hata
        End Try
    End Sub
    'hataların log dosyasına yazıyoruz.
    Public Shared Sub logkayit(ByVal log As String)
        ' Each entry is prefixed with a newline, so it starts on its own line in Log.txt at the
        ' application root. The path comes from HttpContext.Current, so a call without a request
        ' context fails. Every failure is swallowed, so logging never changes the outcome of the
        ' web method that calls it.
        Try
            IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~") & "\Log.txt", Environment.NewLine & log)
        Catch
        End Try
    End Sub
End Class
