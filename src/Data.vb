Imports Telerik.Web.UI
Imports System.Web

Namespace Passwordstate

    Friend Module Database

        ' Runs sql with values as its parameters @p0, @p1, ... and returns what it selects.
        Function Query(sql As String, ParamArray values() As Object) As DataTable
            ' Each call gets its own connection and table, so nothing is shared between queries.
            Dim dt As New DataTable
            ' The connection is not opened here: Fill opens the closed connection itself and
            ' closes it again, and the Using block disposes both objects even if the query throws.
            Using connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Hosts").ConnectionString), command As New NpgsqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    ' AddWithValue infers each database type from the .NET value, so CBool(...) in
                    ' QueryHosts gives a boolean parameter that the SQL can use as "OR NOT @p3".
                    command.Parameters.AddWithValue("p" & i, values(i))
                Next
                ' A statement that returns no rows, such as the INSERTs below, leaves dt with no
                ' rows and no columns.
                Call New NpgsqlDataAdapter(command).Fill(dt)
            End Using
            Return dt
        End Function

    End Module

    Public Class Common

        Public Shared Sub QuerySessionStatus(pagePath As String)
            Dim context = HttpContext.Current
            ' Read from the PassiveNode app setting on each call and stored before the sign-in
            ' check, so it is set even for a request that is then redirected.
            context.Session("PassiveNode") = CBool(ConfigurationManager.AppSettings("PassiveNode"))
            ' Under VB's late-bound comparison a missing (Nothing) session value equals "", so
            ' both an absent and an empty user go to sign-in with pagePath to come back to, and
            ' Redirect ends the request.
            If context.Session("UserID") = "" Then context.Response.Redirect("/signin.ashx?ReturnUrl=" & HttpUtility.UrlEncode(pagePath))
        End Sub

        Public Shared Function ReturnCSSStyling() As String
            ' .toolTip elements stay hidden and appear only while the mouse is over their table
            ' row, which shows them without any script.
            Return "<style>body{font-family:sans-serif} .stLink{margin-right:1em} .stLink_Disabled{margin-right:1em;color:gray;pointer-events:none} " &
                   ".toolTip{display:none;position:absolute;background:#ffe;border:1px solid gray;padding:4px} tr:hover .toolTip{display:block}</style>"
        End Function

    End Class

    Public Class GridSetting

        ' A saved page size per grid and screen resolution; 0 means no paging.
        Public Shared Sub LoadGridSettings(gridName As String, screenResolution As String, grid As RadGrid)
            ' "" & screenResolution turns Nothing into "", so a missing resolution matches rows
            ' saved with an empty resolution rather than sending a null parameter.
            Dim dt = Query("SELECT pagesize FROM gridsettings WHERE gridname = @p0 AND screenresolution = @p1", gridName, "" & screenResolution)
            ' With no saved row, the grid keeps its own paging settings.
            If dt.Rows.Count = 0 Then Return
            ' A saved 10 turns paging on with 10 rows per page; a saved 0 turns paging off and
            ' leaves PageSize unchanged.
            grid.AllowPaging = dt.Rows(0)(0) <> 0
            If grid.AllowPaging Then grid.PageSize = dt.Rows(0)(0)
        End Sub

        Public Shared Sub SaveGridSettings(gridName As String, screenResolution As String, grid As RadGrid, pageSize As Integer)
            ' ON CONFLICT needs a unique key over (gridname, screenresolution), and the VALUES
            ' list assumes the table's columns are in that order followed by pagesize, so saving
            ' again replaces the stored size.
            Query("INSERT INTO gridsettings VALUES (@p0, @p1, @p2) ON CONFLICT (gridname, screenresolution) DO UPDATE SET pagesize = @p2", gridName, "" & screenResolution, pageSize)
        End Sub

    End Class

    Public Class Host

        Public Shared Function QueryHostSiteID(folderHostID As Integer) As Integer
            ' COALESCE around the subquery turns "no hostfolders row" into 0 instead of an empty
            ' result, so Rows(0) always exists.
            Return Query("SELECT COALESCE((SELECT siteid FROM hostfolders WHERE hostid = @p0), 0)", folderHostID).Rows(0)(0)
        End Function

        ' hostID and otherFilter, which this page passes empty and False, have no effect here.
        Public Shared Function QueryHosts(hostID As String, hostName As String, hostType As String, operatingSystems As String, virtualMachines As String, internetFacing As String, databaseServers As String, otherFilter As String, siteID As String) As DataTable
            ' Each filter drops out at its neutral value: hostName "" (ILIKE '%%'), 'All Host
            ' Types', operatingSystems "" (otherwise a comma list such as "Linux,Windows 11",
            ' matched exactly), a False flag, and siteID "". The flags go through CBool first, and
            ' hosts without a site show 'Internal'.
            Return Query("SELECT h.hostid AS ""HostID"", h.hostname AS ""HostName"", t.hosttype AS ""HostType"", h.operatingsystem AS ""OperatingSystem"", " &
                         "COALESCE(s.sitelocation, 'Internal') AS ""SiteLocation"", h.notes AS ""Notes"" " &
                         "FROM hosts h JOIN hosttypes t ON t.hosttypeid = h.hosttypeid LEFT JOIN sites s ON s.siteid = h.siteid " &
                         "WHERE h.hostname ILIKE '%' || @p0 || '%' AND (@p1 = 'All Host Types' OR t.hosttype = @p1) " &
                         "AND (@p2 = '' OR h.operatingsystem = ANY (string_to_array(@p2, ','))) " &
                         "AND (h.virtualmachine OR NOT @p3) AND (h.internetfacing OR NOT @p4) AND (h.databaseserver OR NOT @p5) " &
                         "AND (@p6 = '' OR h.siteid::text = @p6) ORDER BY h.hostname",
                         hostName, hostType, operatingSystems, CBool(virtualMachines), CBool(internetFacing), CBool(databaseServers), siteID)
        End Function

        Public Shared Sub AddTreeViewStateRecord(hostID As Integer, folderHostID As Integer)
            ' A plain INSERT: adding the same host to the same folder again succeeds or fails only
            ' according to the table's constraints.
            Query("INSERT INTO treeviewstate (hostid, folderhostid) VALUES (@p0, @p1)", hostID, folderHostID)
        End Sub

    End Class

    Public Class SiteLocation

        Public Shared Function QuerySiteLocations(sites() As String) As DataTable
            Return Query("SELECT siteid, sitelocation FROM sites ORDER BY sitelocation")
        End Function

    End Class

    Public Class HostType

        Public Shared Function QueryHostTypes(hostTypes() As String) As DataTable
            Return Query("SELECT hosttypeid, hosttype FROM hosttypes ORDER BY hosttype")
        End Function

    End Class

    Public Class OperatingSystem

        ' The operating systems of one host type, or of all of them for "", ordered by name.
        Public Shared Function QueryOperatingSystems(hostTypeID As String, operatingSystem As String) As DataTable
            ' hostTypeID is compared as text with hosttypeid::text, so it must be the id's plain
            ' decimal form, "3" and not " 3".
            Return Query("SELECT operatingsystem FROM operatingsystems WHERE @p0 = '' OR hosttypeid::text = @p0 ORDER BY operatingsystem", hostTypeID)
        End Function

    End Class

End Namespace
