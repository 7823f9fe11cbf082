Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.Reflection
Imports System.Data.SQLite

Module SQL

#Region " Sync parametry "

    ''' <summary>
    ''' One lock serialises every database call in this module. Each call opens, uses and closes its
    ''' own connection inside it.
    ''' </summary>
    Private DBlock As New Object     'DBlock, zamek nad databaze

#End Region

#Region " SQL connection "

    'pokud databaze jeste neexistuje, vytvori ji
    'pak kazdou metodou ji otevre

    Public Function NewSQLconnection(Optional ByVal DatabasePath As String = Nothing) As SQLiteConnection
        Return Nothing
    End Function

    'vytvoreni nove instance connection
    Private Function _NewSQLconnection() As SQLiteConnection
        Try
            Dim Spojeni As New SQLiteConnection     'vytvoreni nove instance spojeni

            Spojeni.ConnectionString = "Data Source=" & DatabasePath & ";"

            Spojeni.Open()

            Return Spojeni
        Catch e As Exception
            Log.Add("SQL._NewSQLconnection", e.Message, cLog.msgType.critical)
            Return Nothing
        End Try
    End Function

#End Region

#Region " SQL commands "

    ''' <summary>
    ''' Turns each result row into XML by filling %column% placeholders in XMLtemplate. Without a
    ''' root name only the last row is returned, and with no rows the result is Nothing. Errors are
    ''' logged and whatever was built so far is returned.
    ''' </summary>
    Public Function SQLtoXML(ByRef SQLconnect As SQLiteConnection, _
                      ByVal SQLquery As String, _
                      ByVal XMLtemplate As String, _
                      Optional ByVal CloseSQLconnect As Boolean = True, _
                      Optional ByVal XMLrootName As String = Nothing, _
                      Optional ByRef Total As String = Nothing, _
                      Optional ByVal Parameters As SQLiteParameter() = Nothing) As XElement

        ' Any connection passed in is closed, and the ByRef variable is replaced by the one opened
        ' below.
        If Not SQLconnect Is Nothing Then SQLconnect.Close()

        'tato funkce prevede vysledek sql selectu do XMLka (vrati XMLtmplate s 
        'nahrazenými hodnotami) a pokud je definovane XMLrootName, vlozi XMLka do XMLrootname a vrati jej.

        If Not SQLquery Like "*SELECT*" Then
            Throw New Exception("SQL.SQLtoXML: Bad query format")
        End If

        Dim XMLresult As XElement = Nothing
        Dim resultSet As SQLiteDataReader = Nothing

        Dim NS As XNamespace = XNamespace.Get("") 'set namespace
        Dim NS_Array As XName = NS.GetName("array")

        'nacteni z cache nebo z databaze
        If Not XMLrootName Is Nothing Then
            XMLresult = New XElement(XMLrootName)
            XMLresult.@array = "1"
        End If

        Try
            Dim SWspeed As New Stopwatch     'konrola rychlosti nacitani ze zdroje
            SWspeed.Start()

            'blokace databaze na tuto misto
            SyncLock DBlock
                SQLconnect = _NewSQLconnection()
                Dim SQLprikaz As SQLiteCommand      'sql prikaz pro zpracovani pozadavku

                ' Each placeholder must sit directly between ">" and "<", as in "<id>%id%</id>".
                ' Only the last one on each template line is found.
                Dim placeholderRegex As New Regex(".*\>\%(?<sqlitemname>.+)\%\<.*")
                Dim XMLmatches As MatchCollection = placeholderRegex.Matches(XMLtemplate)
                Dim XMLrow As String
                Dim XMLitemName As String
                Dim XMLmatch As Match

                SQLprikaz = SQLconnect.CreateCommand
                SQLprikaz.CommandText = SQLquery
                If Parameters IsNot Nothing Then SQLprikaz.Parameters.AddRange(Parameters)

                resultSet = SQLprikaz.ExecuteReader

                'vysledek hledani
                While resultSet.Read

                    XMLrow = XMLtemplate
                    For Each XMLmatch In XMLmatches

                        XMLitemName = XMLmatch.Groups("sqlitemname").Value
                        ' Values are escaped before parsing so that text like "<" or "&" cannot
                        ' break the row's XML. A placeholder naming a missing column throws.
                        XMLrow = Replace(XMLrow, "%" & XMLitemName & "%", SafeXML(resultSet.Item(XMLitemName).ToString))
                    Next

                    If XMLrootName Is Nothing Then
                        XMLresult = XElement.Parse(XMLrow)
                    Else
                        XMLresult.Add(XElement.Parse(XMLrow))
                    End If
                End While
                resultSet.Close()

                'pokud je uveden parametr TOTAL tak i sejme celkovy poce vysledky
                If Not Total Is Nothing Then
                    Try
                        'ziskani celkoveho poctu vysledku
                        Dim start As Integer = SQLquery.IndexOf("FROM") + 1
                        Dim end_ As Integer

                        If SQLquery.IndexOf("ORDER") > 0 Then
                            end_ = SQLquery.IndexOf("ORDER") + 1
                        ElseIf SQLquery.IndexOf("LIMIT") > 0 Then
                            end_ = SQLquery.IndexOf("LIMIT")
                        Else
                            end_ = SQLquery.Length + 1
                        End If

                        SQLprikaz = SQLconnect.CreateCommand
                        SQLprikaz.CommandText = "SELECT COUNT(*) " & Mid(SQLquery, start, end_ - start)
                        Dim scalar As Object = SQLprikaz.ExecuteScalar

                        Total = scalar.ToString

                    Catch e As Exception
                        Log.Add("SQL.SQLtoXML.total", e.Message, cLog.msgType.critical)
                    End Try
                End If

                SQLprikaz.Dispose()
                SQLconnect.Close()
            End SyncLock

            ' Queries slower than 200 ms are logged with their text.
            If SWspeed.ElapsedMilliseconds > 200 Then
                Log.Add("SQL.SQLtoXML", SWspeed.ElapsedMilliseconds & "ms: " & SQLquery, cLog.msgType.critical)
            End If

        Catch e As Exception
            Log.Add("SQL.SQLtoXML", e.Message, cLog.msgType.critical)
            If Not resultSet Is Nothing Then resultSet.Close()
            If Not SQLconnect Is Nothing Then SQLconnect.Close()
        End Try

        Return XMLresult
    End Function

    'funkce SQLexecute vykona prikaz a po jeho vykonani zavre komunikaci s databazi
    'navratovou hodnotou funkce SQLexecute je SQLcommand.ExecuteNonQuery()
    'ktery vraci pocet zmenenych dat, napr. v INSERT, UPDATE nebo DELETE prikazu.
    Public Function SQLexecute(ByRef SQLconnect As SQLiteConnection, _
                                ByVal SQLquery As String, _
                               Optional ByVal CloseSQLconnect As Boolean = True, _
                               Optional ByVal Parameters As SQLiteParameter() = Nothing) As Integer

        Dim finalResult As Integer = 0
        If Not SQLconnect Is Nothing Then SQLconnect.Close()

        Try
            Dim SWspeed As New Stopwatch     'konrola rychlosti nacitani ze zdroje
            SWspeed.Start()

            SyncLock DBlock
                SQLconnect = _NewSQLconnection()

                Dim SQLprikaz As SQLiteCommand = SQLconnect.CreateCommand       'sql prikaz pro zpracovani pozadavku

                SQLprikaz.CommandText = SQLquery
                If Parameters IsNot Nothing Then SQLprikaz.Parameters.AddRange(Parameters)

                finalResult = SQLprikaz.ExecuteNonQuery

                SQLprikaz.Dispose()
                SQLconnect.Close()
            End SyncLock

            If SWspeed.ElapsedMilliseconds > 200 Then
                Log.Add("SQL.SQLexecute", SWspeed.ElapsedMilliseconds & "ms: " & SQLquery, cLog.msgType.critical)
            End If

            Return finalResult
        Catch e As Exception
            Log.Add("SQL.SQLexecute", e.Message & " (" & SQLquery & ")", cLog.msgType.critical)
            If Not SQLconnect Is Nothing Then SQLconnect.Close()

            Return 0
        End Try
    End Function

    'funkce SQLoneRow vykona prikaz select, ktery vraci max 1 radek 
    'a navratovou hodnotu, ktera
    'je sloupec zapsana do dictionary
    Public Function SQLoneRow(ByRef SQLconnect As SQLiteConnection, _
                              ByVal SQLquery As String, _
                              Optional ByVal CloseSQLconnect As Boolean = True, _
                              Optional ByVal Parameters As SQLiteParameter() = Nothing) As Dictionary(Of String, String)

        If Not SQLconnect Is Nothing Then SQLconnect.Close()
        Dim finalResult As New Dictionary(Of String, String)
        Dim sqlResult As SQLiteDataReader = Nothing

        Try
            Dim SWspeed As New Stopwatch     'konrola rychlosti nacitani ze zdroje
            SWspeed.Start()

            SyncLock DBlock
                SQLconnect = _NewSQLconnection()

                Dim SQLprikaz As SQLiteCommand = SQLconnect.CreateCommand       'sql prikaz pro zpracovani pozadavku
                SQLprikaz.CommandText = SQLquery
                If Parameters IsNot Nothing Then SQLprikaz.Parameters.AddRange(Parameters)

                sqlResult = SQLprikaz.ExecuteReader

                'vysledek hledani
                If sqlResult.Read Then
                    For I As Integer = 0 To sqlResult.VisibleFieldCount - 1
                        finalResult.Add(sqlResult.GetName(I), IIf(sqlResult.GetValue(I) Is DBNull.Value, 0, sqlResult.GetValue(I)))
                    Next
                Else
                    ' zadny radek: kazdy sloupec je "0", stejne jako NULL (volajici to tak testuji)
                    For I As Integer = 0 To sqlResult.VisibleFieldCount - 1
                        finalResult.Add(sqlResult.GetName(I), 0)
                    Next
                End If
                sqlResult.Close()

                SQLprikaz.Dispose()
                SQLconnect.Close()
            End SyncLock

            If SWspeed.ElapsedMilliseconds > 200 Then
                Log.Add("SQL.SQLoneRow", SWspeed.ElapsedMilliseconds & "ms: " & SQLquery, cLog.msgType.critical)
            End If
        Catch e As Exception
            Log.Add("SQL.SQLoneRow", e.Message, cLog.msgType.critical)
            If Not sqlResult Is Nothing Then sqlResult.Close()
            If Not SQLconnect Is Nothing Then SQLconnect.Close()
        End Try

        Return finalResult
    End Function

    'uklada data do db v davkach
    'sqlMessage = SQL pri, value = hodnota ve formatu "... ,(data1),(data2)",
    'pocet = aktualni pocet zapisu od zacatku buffer,
    'limitPocet = pocet zapisu, za kterym uz nebudeme dalsi zapis skladat ale vlozime
    Public Sub InsertDataToDB(ByVal SQLquery As String, _
                                    ByRef buffer As String, _
                                    ByRef count As Integer, _
                                    Optional ByVal limitCount As Integer = 0)

        'odpocet count
        count += 1

        ' Count and buffer are reset even when the buffer was empty.
        If count >= limitCount Then
            If buffer.Length > 0 Then

                'pripojeni
                Dim sqlc As SQLiteConnection = _
                _NewSQLconnection()

                'kompletace query
                'spusteni insert query
                If SQLexecute(sqlc, SQLquery & buffer) = 0 Then Exit Sub
            End If

            'reset count
            buffer = ""
            count = 0
        End If
    End Sub

    'check input
    Public Function CheckInput(ByVal value As String) As String
        ' Doubles single quotes for use inside a SQL string literal, so O'Neil becomes O''Neil.
        Return value.Replace("'", "''")
    End Function

#End Region

#Region " Safe XML "

    Private Function SafeXML(ByVal strXML As String) As String
        'Funkce vrati vstupni text v definici platneho XML datoveho formatu
        Dim strResult As String

        ' "&" is replaced first so the entities added below are not escaped again. Apostrophes are
        ' left as they are, so template attributes must use double quotes.
        strResult = Replace(strXML, "&", "&amp;")
        strResult = Replace(strResult, """", "&quot;")
        strResult = Replace(strResult, "<", "&lt;")
        strResult = Replace(strResult, ">", "&gt;")

        Return strResult
    End Function

#End Region

End Module
