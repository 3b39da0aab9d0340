Imports MySql.Data.MySqlClient
Imports System.Data

Module modProductCache
    ''' <summary>
    ''' Holds the rows from the last successful load. It is replaced only after a fill completes, so
    ''' a failed reload keeps the previous rows in memory.
    ''' </summary>
    Private dtCache As DataTable = Nothing
    ''' <summary>
    ''' Set back to False by InvalidateCache and left False by any failed load. While it is False,
    ''' every EnsureCacheLoaded call queries the database again.
    ''' </summary>
    Private isCacheValid As Boolean = False

    ''' <summary>
    ''' Only marks the cache stale. The old rows stay in dtCache until the next EnsureCacheLoaded or
    ''' GetFilteredProducts call reloads them.
    ''' </summary>
    Public Sub InvalidateCache()
        isCacheValid = False
    End Sub

    ''' <summary>
    ''' Reloads when the cache is marked stale or has never been filled. If ConnectDB returns False,
    ''' or the query throws (the error is shown in a message box), the flag stays False and the next
    ''' call tries again.
    ''' </summary>
    Public Sub EnsureCacheLoaded()
        If Not isCacheValid OrElse dtCache Is Nothing Then
            Try
                If ConnectDB() Then
                    ' 1. Main Products
                    ' 2. Packaging (Unions for "Search by Unit" scenario)
                    Dim query As String = "SELECT p.prod_id, p.item_code, IFNULL(p.barcode, '') AS barcode, p.item_name, IFNULL(p.arabic_name, '') AS arabic_name, IFNULL(c.cat_name, 'General') AS category, IFNULL(u.unit_name, 'PCS') AS unit, " &
                                          "p.cost_price, p.sale_price, p.stock_qty, p.min_stock_alert, " &
                                          "0 AS is_packaging " &
                                          "FROM products p " &
                                          "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                          "LEFT JOIN units u ON p.unit_id = u.unit_id " &
                                          "WHERE p.is_active = 1 " &
                                          "UNION " &
                                          "SELECT p.prod_id, p.item_code, pk.pack_barcode AS barcode, p.item_name, p.arabic_name, IFNULL(c.cat_name, 'General') AS category, pk.pack_name AS unit, " &
                                          "p.cost_price, pk.pack_price AS sale_price, p.stock_qty, p.min_stock_alert, " &
                                          "1 AS is_packaging " &
                                          "FROM product_packaging pk " &
                                          "JOIN products p ON pk.prod_id = p.prod_id " &
                                          "LEFT JOIN categories c ON p.cat_id = c.cat_id " &
                                          "WHERE p.is_active = 1 " &
                                          "ORDER BY item_name"

                    ' The UNION yields one row per active product plus one per packaging entry,
                    ' marked by is_packaging 0 or 1. A product with two packs therefore appears
                    ' three times with the same prod_id. Packaging rows carry the pack barcode,
                    ' the pack name as unit and pack_price as sale_price, and UNION drops rows
                    ' identical in every column.
                    Dim da As New MySqlDataAdapter(query, dbConn)
                    Dim tempDT As New DataTable()
                    da.Fill(tempDT)
                    ' The table is filled under a separate name first, so dtCache never refers to
                    ' a half-filled table.
                    dtCache = tempDT
                    isCacheValid = True
                End If
            Catch ex As Exception
                MsgBox("Error loading product cache: " & ex.Message, MsgBoxStyle.Critical)
            Finally
                ' Runs on success, on error and when ConnectDB returned False, so the connection
                ' is always released.
                DisconnectDB()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns at most 200 rows, ranked by relevance when any search text is given, otherwise
    ''' sorted by item name. Some paths return a detached copy and others a view over dtCache
    ''' itself.
    ''' </summary>
    Public Function GetFilteredProducts(query As String, Optional onlyMainProducts As Boolean = False, Optional barcodeQuery As String = "") As DataView
        EnsureCacheLoaded()
        ' The empty view has no columns at all, so it only happens when no load has ever
        ' succeeded.
        If dtCache Is Nothing Then Return New DataView(New DataTable())

        Dim filterStr As String = ""
        ' Hides packaging rows, leaving one row per product.
        If onlyMainProducts Then filterStr = "is_packaging = 0"

        ' Build dynamic filter parts
        Dim parts As New List(Of String)

        ' Target Barcode Search (if provided)
        If Not String.IsNullOrWhiteSpace(barcodeQuery) Then
            ' Doubling single quotes keeps user text inside the quoted RowFilter literal, e.g.
            ' O'Neil becomes O''Neil.
            Dim bq = EscapeLikeValue(barcodeQuery)
            parts.Add($"(barcode LIKE '%{bq}%' OR item_code LIKE '%{bq}%')")
        End If

        ' General Text Search: name, code, or barcode
        If Not String.IsNullOrWhiteSpace(query) Then
            Dim q = EscapeLikeValue(query)
            ' With a dedicated barcode term, the general term no longer matches barcode, and both
            ' terms must match because the parts are joined with AND.
            If String.IsNullOrWhiteSpace(barcodeQuery) Then
                parts.Add($"(item_name LIKE '%{q}%' OR item_code LIKE '%{q}%' OR barcode LIKE '%{q}%')")
            Else
                ' If we have both, search for name/code matching query
                parts.Add($"(item_name LIKE '%{q}%' OR item_code LIKE '%{q}%')")
            End If
        End If

        ' Combine parts
        If parts.Count > 0 Then
            ' Example: onlyMainProducts with query "milk" gives is_packaging = 0 AND ((item_name
            ' LIKE '%milk%' OR item_code LIKE '%milk%' OR barcode LIKE '%milk%')).
            Dim combined = "(" & String.Join(" AND ", parts) & ")"
            If filterStr <> "" Then
                filterStr = filterStr & " AND " & combined
            Else
                filterStr = combined
            End If
        End If

        Dim dv As New DataView(dtCache)
        dv.RowFilter = filterStr

        ' Ranking & Sort Logic (items starting with query or matching barcode first)
        If Not String.IsNullOrWhiteSpace(query) Or Not String.IsNullOrWhiteSpace(barcodeQuery) Then
            Try
                ' Terms are lowercased and trimmed only for ranking, while the RowFilter above
                ' used the untrimmed text.
                Dim ql = If(Not String.IsNullOrWhiteSpace(query), query.ToLower().Trim(), "")
                Dim bql = If(Not String.IsNullOrWhiteSpace(barcodeQuery), barcodeQuery.ToLower().Trim(), "")
                ' Scores each filtered row from 0 to 5, breaks ties by item name and keeps the
                ' first 200. Example for query "123": barcode "123" scores 0, code "123" scores 1,
                ' name "123 soap" scores 2, name "pack 123" scores 3, barcode "12345" scores 4.
                Dim results = dv.Cast(Of DataRowView).
                              Select(Function(drv) drv.Row).
                              OrderBy(Function(row)
                                          Dim name As String = If(row.Field(Of String)("item_name"), "").ToLower()
                                          Dim code As String = If(row.Field(Of String)("item_code"), "").ToLower()
                                          Dim bc As String = If(row.Field(Of String)("barcode"), "").ToLower()

                                          ' Rank scoring (lower is better)
                                          ' 0: Barcode is exact
                                          ' 1: Code is exact
                                          ' 2: Name starts with
                                          ' 3: Name contains
                                          ' 4: Barcode/Code starts with
                                          If (ql <> "" AndAlso bc = ql) Or (bql <> "" AndAlso bc = bql) Then Return 0
                                          If (ql <> "" AndAlso code = ql) Or (bql <> "" AndAlso code = bql) Then Return 1
                                          If ql <> "" AndAlso name.StartsWith(ql) Then Return 2
                                          If ql <> "" AndAlso name.Contains(ql) Then Return 3
                                          ' Only rows whose name does not contain the query reach
                                          ' this test. Rows matched by a code or barcode fragment
                                          ' in the middle fall through to 5.
                                          If (ql <> "" AndAlso (bc.StartsWith(ql) Or code.StartsWith(ql))) OrElse (bql <> "" AndAlso (bc.StartsWith(bql) Or code.StartsWith(bql))) Then Return 4
                                          Return 5
                                      End Function).
                              ThenBy(Function(row) row.Field(Of String)("item_name")).
                              Take(200)

                ' CopyToDataTable throws on an empty sequence, hence the Any check. An empty
                ' result is a schema clone of the cache, so callers still get every column.
                If results.Any() Then
                    Return New DataView(results.CopyToDataTable())
                Else
                    Return New DataView(dtCache.Clone())
                End If
            Catch
                ' Any failure while ranking or copying falls back to the filtered view sorted by
                ' name, unranked and without the 200-row cap.
                dv.Sort = "item_name"
                Return dv
            End Try
        Else
            dv.Sort = "item_name"
            ' Limit initial load or general search to avoid 13k item lag
            If dv.Count > 200 Then
                Try
                    ' Takes the first 200 rows in name order as a detached copy.
                    Return New DataView(dv.Cast(Of DataRowView)().Take(200).Select(Function(drv) drv.Row).CopyToDataTable())
                Catch
                    Return dv
                End Try
            End If
            ' With 200 or fewer rows, the returned view is over dtCache itself.
            Return dv
        End If
    End Function

    ''' <summary>
    ''' Doubles single quotes and wraps LIKE wildcard and bracket characters in brackets so they
    ''' match literally inside a RowFilter pattern.
    ''' </summary>
    Private Function EscapeLikeValue(value As String) As String
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            Select Case c
                Case "["c, "]"c, "*"c, "%"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
End Module
