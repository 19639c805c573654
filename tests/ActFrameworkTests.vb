Imports Act.Framework
Imports Act.Framework.Database

''' <summary>The ACT! stand-in's data layer rules that the query framework and the panels rest on.</summary>
Public Class ActFrameworkTests
    Implements IDisposable

    Private ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), "actfw-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly Fw As New ActFramework()
    Private ReadOnly Cp As New CommandProcessor()
    Private ReadOnly Cs As String

    Public Sub New()
        Fw.LogOn(DbFile, "Chris Huffman", "")
        Dim pi = GetType(Security.SessionManager).GetProperty("CommandLoader", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Cs = CType(pi.GetValue(Fw.SessionManager, Nothing), CommandLoader).ConnectionString
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Fw.LogOff()
        Try
            File.Delete(DbFile)
        Catch
        End Try
    End Sub

    Private Function Ids(sql As String) As List(Of Guid)
        Return Cp.ExecuteQuery(Cs, sql).Rows.Cast(Of DataRow)().Select(Function(r) CType(r(0), Guid)).ToList()
    End Function

    <Fact>
    Public Sub TSqlDatePartGetUtcDateAndBitTrueSelectTheSameRowsAsComputedFromTheData()
        ' expected sets computed in .NET from the plain rows
        Dim all = Cp.ExecuteQuery(Cs, "SELECT ACTIVITYID, ISCLEARED, STARTTIME FROM ACTIVITY").Rows.Cast(Of DataRow)()
        Dim cutoff = DateTime.UtcNow.AddDays(-30)
        Dim expected = all.Where(Function(r) CBool(r("ISCLEARED")) AndAlso CDate(r("STARTTIME")) >= cutoff).Select(Function(r) CType(r(0), Guid)).OrderBy(Function(g) g).ToList()
        Dim got = Ids("SELECT ""ACTIVITY"".ACTIVITYID FROM ""ACTIVITY"" WHERE ""ACTIVITY"".""ISCLEARED"" = 'TRUE' AND ""ACTIVITY"".""STARTTIME"" >= GETUTCDATE() - 30").OrderBy(Function(g) g).ToList()
        Assert.NotEmpty(expected)
        Assert.Equal(expected, got)

        Dim contacts = Cp.ExecuteQuery(Cs, "SELECT CONTACTID, [Join Date] FROM CONTACT").Rows.Cast(Of DataRow)()
        Dim month = contacts.Where(Function(r) r(1) IsNot DBNull.Value).Select(Function(r) CDate(r(1)).Month).First()
        Dim expectedMonth = contacts.Where(Function(r) r(1) IsNot DBNull.Value AndAlso CDate(r(1)).Month = month).Select(Function(r) CType(r(0), Guid)).OrderBy(Function(g) g).ToList()
        Assert.Equal(expectedMonth, Ids("SELECT CONTACT.CONTACTID FROM CONTACT WHERE DATEPART(m, CONTACT.[Join Date]) = " & month).OrderBy(Function(g) g).ToList())
    End Sub

    <Fact>
    Public Sub UnquotedGroupTableDateLiteralsAndProceduresRunLikeOnTheActServer()
        ' the product panel's group query names the GROUP view unquoted in its select list
        Dim t = Cp.ExecuteQuery(Cs, "SELECT OPPORTUNITY.OPPORTUNITYID, PRODUCT_SERVICE.*, OPPORTUNITY.*, GROUP.* FROM PRODUCT_SERVICE INNER JOIN OPPORTUNITY_PRODUCTSERVICE ON PRODUCT_SERVICE.PRODUCTSERVICEID = OPPORTUNITY_PRODUCTSERVICE.PRODUCTSERVICEID INNER JOIN OPPORTUNITY ON OPPORTUNITY_PRODUCTSERVICE.OPPORTUNITYID = OPPORTUNITY.OPPORTUNITYID LEFT OUTER JOIN GROUP_OPPORTUNITY ON OPPORTUNITY.OPPORTUNITYID = GROUP_OPPORTUNITY.OPPORTUNITYID INNER JOIN ""GROUP"" ON ""GROUP"".GROUPID = GROUP_OPPORTUNITY.GROUPID")
        Assert.True(t.Rows.Count > 0)
        ' a M/d/yyyy literal compares as a date, as SQL Server converts it
        Dim day = DateTime.Today.AddDays(-20)
        Dim expected = Cp.ExecuteQuery(Cs, "SELECT HISTORYID, STARTTIME FROM HISTORY").Rows.Cast(Of DataRow)().Count(Function(r) CDate(r(1)) >= day)
        Assert.Equal(expected, Cp.ExecuteQuery(Cs, "SELECT HISTORYID FROM HISTORY WHERE STARTTIME >= '" & day.ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture) & "'").Rows.Count)
        Assert.Equal(0, Cp.ExecuteNonQuery(Cs, "EXEC PRC_REPORT_MAKE_OLEDBVIEWS"))
        Assert.ThrowsAny(Of Exception)(Sub() Cp.ExecuteQuery(Cs, "SELECT NOSUCHCOLUMN FROM CONTACT"))
    End Sub

    <Fact>
    Public Sub ObjectModelUpdatesAndDeletesAreSeenByTheReportingViews()
        Dim open = Fw.Opportunities.GetOpportunities(Nothing, New IFilterCriteria() {New InFilterCriteria(Fw.Opportunities.GetStatusFieldDescriptor, New Integer() {0})})
        Assert.True(open.Count > 0)
        Dim opp = open(0)
        opp.Status = Opportunities.OpportunityStatus.Lost
        opp.Update()
        Dim sqlId = "'" & opp.ID.ToString() & "'"
        Assert.Equal(1, Cp.ExecuteQuery(Cs, "SELECT OPPORTUNITYID FROM OPPORTUNITY WHERE OPPORTUNITYID = " & sqlId & " AND STATUS = 'CLOSED - LOST'").Rows.Count)
        Assert.Equal(open.Count - 1, Fw.Opportunities.GetOpportunities(Nothing, New IFilterCriteria() {New InFilterCriteria(Fw.Opportunities.GetStatusFieldDescriptor, New Integer() {0})}).Count)
        Fw.Opportunities.DeleteEntity(opp)
        Assert.Equal(0, Cp.ExecuteQuery(Cs, "SELECT PRODUCTSERVICEID FROM OPPORTUNITY_PRODUCTSERVICE WHERE OPPORTUNITYID = " & sqlId).Rows.Count)
        Assert.Equal(0, Cp.ExecuteQuery(Cs, "SELECT CONTACTID FROM CONTACT_OPPORTUNITY WHERE OPPORTUNITYID = " & sqlId).Rows.Count)
    End Sub
End Class
