Imports Act.WelvoVia.QueryFramework

''' <summary>One logged-on copy of the demo database and one query engine over it, shared by the tests.</summary>
Public Class QueryFrameworkFixture
    Implements IDisposable

    ''' <summary>
    ''' A new GUID-named file under the temp folder for each fixture, so separate runs never share a
    ''' database; Dispose deletes it again.
    ''' </summary>
    Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), "qf-" & Guid.NewGuid().ToString("N") & ".db")
    Public ReadOnly Framework As New Act.Framework.ActFramework()
    Public ReadOnly Engine As QueryEngine

    Public Sub New()
        ' The logon comes before the engine is built, so the engine is made over a framework that
        ' is already logged on.
        Framework.LogOn(DbFile, "Chris Huffman", "")
        Engine = New QueryEngine(Framework)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Logs off before deleting the file. Any exception from File.Delete is swallowed, so a
        ' failed cleanup never fails the run.
        Framework.LogOff()
        Try
            File.Delete(DbFile)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' xUnit builds one QueryFrameworkFixture for the whole class and passes it to each test instance's
''' constructor, so every test queries the same database through the same engine.
''' </summary>
Public Class QueryFrameworkTests
    Implements IClassFixture(Of QueryFrameworkFixture)

    Private ReadOnly qe As QueryEngine

    Public Sub New(f As QueryFrameworkFixture)
        qe = f.Engine
    End Sub

    ''' <summary>The base query the panels build for an entity view (AdvancedQueryInfo.LoadMainEntityQueries).</summary>
    Private Shared Function EntityQuery(view As String) As BaseQuery
        ' String.Format fills only the first part, so the " {0})" appended after it stays a
        ' placeholder. For view CONTACT, ReturnSQL reads SELECT "CONTACT".CONTACTID, "CONTACT".*
        ' FROM "CONTACT" WHERE "CONTACT".CONTACTID IN ( {0}), and QuerySQL reads SELECT
        ' "CONTACT".CONTACTID FROM "CONTACT".
        Return New BaseQuery With {.Name = view, .ReturnEntity = view,
            .ReturnSQL = String.Format("SELECT ""{0}"".{0}ID, ""{0}"".* FROM ""{0}"" WHERE ""{0}"".{0}ID IN (", view) & " {0})",
            .QuerySQL = String.Format("SELECT ""{0}"".{0}ID FROM ""{0}""", view)}
    End Function

    Private Function Item(view As String, field As String, op As String, value As String, Optional nextOp As String = "AND",
                          Optional lp As String = "", Optional rp As String = "", Optional negate As Boolean = False) As QueryItem
        ' Looks up the table by view name and the field by its display name. The table alias is
        ' the provider view name, and the operator is resolved by name for that field. By default
        ' an item is joined to the next one with AND, has no parentheses and is not negated.
        Dim t As Table = qe.TableController.GetTable(view)
        Dim f = t.GetField(field)
        Return New QueryItem With {.Table = New QueryTable With {.Table = t, .TableAlias = t.ProviderViewName}, .Field = f,
            .Operator = CType(qe.GetOperator(f, op), QueryOperator), .Value = value, .NextOperation = nextOp,
            .LParenthesis = lp, .RParenthesis = rp, .Not = negate}
    End Function

    Private Function Query(view As String, ParamArray items As QueryItem()) As QueryItemsList
        ' Items keep the order given, which is the order their NextOperation values and
        ' parentheses are read in.
        Dim l As New QueryItemsList With {.BaseQuery = EntityQuery(view)}
        l.AddRange(items)
        Return l
    End Function

    Private Function Run(list As QueryItemsList, column As String) As String()
        ' Builds the SQL, runs it, reads the one column as strings and sorts them. The expected
        ' arrays therefore do not depend on the order the database returns rows in.
        Dim dt As DataTable = qe.ExecuteSQL(qe.BuildSQLFromQueryItems(list))
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(column))).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub LoadsTablesAndFieldsFromTheMetadata()
        Dim contact As Table = qe.TableController.GetTable("contact")
        Assert.Equal("CONTACTID", contact.PrimaryKey)
        Assert.Equal("NVARCHAR", contact.GetField("City").PhysicalDataType)
        Assert.Null(contact.GetField("Company ID"))          ' another view's key is left out
        Dim user As Table = qe.TableController.GetTable("ACCESSOR")
        Assert.Equal("User", user.DisplayName)
        ' The user table exposes exactly one field, shown as Name.
        Assert.Equal({"Name"}, user.Fields.Select(Function(f) f.DisplayName).ToArray())
        Assert.NotNull(qe.TableController.GetTable("CONTACT_HISTORY"))
    End Sub

    <Fact>
    Public Sub TextCriteriaReturnTheMatchingContacts()
        ' City = Seattle OR (City starts with "bost" AND NOT last name contains "pea"), with a blank row between
        Dim list = Query("CONTACT", Item("CONTACT", "City", "Equals", "seattle", "OR"), New QueryItem(),
                         Item("CONTACT", "City", "Starts With", "bost", lp:="("),
                         Item("CONTACT", "Last Name", "Contains", "pea", rp:=")", negate:=True))
        ' Seattle gives one name and the Boston starts-with test gives the others. The negated
        ' contains test removes any Boston name holding "pea".
        Assert.Equal({"Davolio", "Fuller", "Leverling"}, Run(list, "CONTACT__LASTNAME"))
        ' Four items went in. A count of three after building shows the blank item was removed
        ' from the list itself.
        Assert.Equal(3, list.Count)
    End Sub

    <Fact>
    Public Sub NumberCriteriaReturnTheMatchingOpportunities()
        ' No NextOperation is given, so the two bounds are joined by the default AND, giving a
        ' probability over 50 and up to 90.
        Dim list = Query("OPPORTUNITY", Item("OPPORTUNITY", "Probability", "Greater Than", "50"),
                         Item("OPPORTUNITY", "Probability", "Less Than or Equal", "90"))
        Assert.Equal({"Contoso factory line", "Fabrikam licences", "Litware upgrade"}, Run(list, "OPPORTUNITY__OPPORTUNITY"))
    End Sub

    <Fact>
    Public Sub DateCriteriaReturnTheMatchingRecords()
        ' The window is counted back from the current date, so the expected names are those
        ' created within the last 100 days.
        Dim recent = Query("CONTACT", Item("CONTACT", "Create Date", "Within Last (Days)", "100"))
        Assert.Equal({"Buchanan", "Callahan", "King", "Suyama"}, Run(recent, "CONTACT__LASTNAME"))
        ' datetime Equals covers the whole day given
        Dim closeDay As String = DateTime.UtcNow.Date.AddDays(20).ToString("yyyy-MM-dd")
        ' An opportunity closing on the exact day 20 days ahead, OR one closing on or before 20
        ' days ago.
        Dim onDay = Query("OPPORTUNITY", Item("OPPORTUNITY", "Estimated Close Date", "Equals", closeDay, "OR"),
                          Item("OPPORTUNITY", "Estimated Close Date", "On or Before", DateTime.UtcNow.Date.AddDays(-20).ToString("yyyy-MM-dd")))
        Assert.Equal({"Northwind store rollout", "Northwind support renewal"}, Run(onDay, "OPPORTUNITY__OPPORTUNITY"))
    End Sub

    <Fact>
    Public Sub SavedCriteriaReloadToTheSameSQL()
        ' The apostrophe tests quoting. The parentheses and the negation test that both survive
        ' the XML round trip.
        Dim list = Query("CONTACT", Item("CONTACT", "City", "Equals", "O'Brien town", "OR", "("),
                         Item("CONTACT", "Create Date", "Within Last (Days)", "90", rp:=")", negate:=True))
        Dim xml As String = qe.SerializeQueryItems(list)
        Assert.StartsWith("<BaseQuery", xml)
        Dim reloaded As QueryItemsList = qe.DeserializeQueryItems(xml)
        Assert.NotNull(reloaded)
        Assert.Equal(qe.BuildSQLFromQueryItems(list), qe.BuildSQLFromQueryItems(reloaded))
        ' The single quote comes back doubled inside the SQL string literal.
        Assert.Contains("'O''Brien town'", qe.BuildSQLFromQueryItems(reloaded))
    End Sub

    <Fact>
    Public Sub QueryWithoutBaseQueryIsRejected()
        Dim list As New QueryItemsList
        list.Add(Item("CONTACT", "City", "Equals", "Boston"))
        ' Assert.Throws matches the exact type, so this passes only for a plain Exception and not
        ' for a subclass.
        Dim ex = Assert.Throws(Of Exception)(Function() qe.BuildSQLFromQueryItems(list))
        Assert.Equal("No Base Query was given.", ex.Message)
        Assert.False(list.IsQueryValid())
    End Sub

    <Fact>
    Public Sub UnbalancedParenthesesAreRejected()
        ' The first item opens and closes its own parenthesis, and the second closes one more,
        ' leaving one ")" too many.
        Dim list = Query("CONTACT", Item("CONTACT", "City", "Equals", "Boston", "OR", "(", ")"),
                         Item("CONTACT", "City", "Equals", "Austin", rp:=")"))
        Dim ex = Assert.Throws(Of Exception)(Function() qe.BuildSQLFromQueryItems(list))
        Assert.StartsWith("Parenthesis are not balanced.", ex.Message)
    End Sub

    <Fact>
    Public Sub ValueThatDoesNotFitItsOperatorMakesTheQueryInvalid()
        ' a text value for a numeric operator would otherwise go into the SQL unquoted
        Dim list = Query("OPPORTUNITY", Item("OPPORTUNITY", "Probability", "Greater Than", "50 OR 1=1"))
        ' The check rejects the value before any SQL is run.
        Dim ex = Assert.Throws(Of Exception)(Function() qe.BuildSQLFromQueryItems(list))
        Assert.Equal("Your query is not valid.", ex.Message)
    End Sub

    <Fact>
    Public Sub SQLNamingUnknownColumnsRaisesFailedToParse()
        ' An unknown column makes ExecuteSQL raise this exception type.
        Assert.Throws(Of FailedToParseSQLException)(Function() qe.ExecuteSQL("SELECT CONTACT.NOSUCHFIELD FROM CONTACT"))
    End Sub

End Class
