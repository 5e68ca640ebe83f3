Imports ClosedXML.Excel
Imports System.Xml.Linq

''' <summary>
''' Import Margins behind the subscription check (its group stays hidden as designed): the quote workbook
''' becomes QuoteSales.xml/.xlsx, the project is generated, the margin built and saved, the import audited.
''' </summary>
Public Class MarginTests
    ''' <summary>
    ''' The audit file lives in the add-in's working folder, and each test reads back only its
    ''' newest line, which is written by the import call just made.
    ''' </summary>
    Private Shared ReadOnly AuditLog As String = Path.Combine(AddinSession.WorkingFolder, "QuoteImportAudit.log")

    ''' <summary>Runs body with UserRoles.xml naming another admin and these quote-import users; then puts the file back.</summary>
    Private Shared Sub WithQuoteImportUsers(users As String(), body As Action)
        ' Only someone.else is listed as admin, so whether the current user may import depends
        ' only on the users passed in here.
        RoleFiles.WithRoles(RoleFiles.Roles({"someone.else"}, users), body)
    End Sub

    Private Shared Function LastAudit() As String
        ' Reads the whole log on every call and returns its newest line. Last throws on an empty
        ' log, so call this only after an import has run.
        Return File.ReadAllLines(AuditLog).Last()
    End Function

    <Fact>
    Public Sub ImportMargins_QuoteBecomesSalesProjectAndMargin()
        ' The current user's name, lowercased, is the only quote-import user, so the role check
        ' lets this run through to the file dialog.
        WithQuoteImportUsers({Environment.UserName.ToLowerInvariant()},
            Sub()
                Dim quote = Path.Combine(AddinSession.Root, "Quote7.xlsx")
                Using book As New XLWorkbook()
                    ' Four rows go in: a header, component 1 (2 at 8000), a Subtotal row, and
                    ' component 3 (1 at 1000). Later checks show that the Subtotal row yields no
                    ' task and no sales line.
                    book.Worksheets.Add("Quote").Cell(1, 1).InsertData(New Object()() {
                        New Object() {"CS_ComponentID", "Component Name", "Quantity", "Unit Sales Price"},
                        New Object() {1, "Control Panel", 2, 8000},
                        New Object() {"Subtotal", "", "", 16000},
                        New Object() {3, "Remote Display", 1, 1000}})
                    book.SaveAs(quote)
                End Using
                ' The new project is the active one, and the import builds its tasks into it.
                Dim pj = TestProjects.NewProject()
                ' The answers are queued before the call: the file dialog gets the quote workbook,
                ' then the completion message is dismissed.
                Dialogs.Expect(FileDialogs.Choose("Select Quote File", quote), Dialogs.Press("Quote import completed", "OK"))
                Assert.True(GarbeBex.QuoteImportWorkflow.ImportQuoteAndGenerateProject())
                Assert.True(Dialogs.AllUsed)

                Dim tasks = pj.Tasks.Cast(Of MSProject.Task)().ToList()
                ' Only the two component names reach outline level 1, so the Subtotal row was
                ' skipped. The other four of the six tasks sit below them.
                Assert.Equal({"Control Panel", "Remote Display"}, tasks.Where(Function(t) t.OutlineLevel = 1).Select(Function(t) t.Name))
                Assert.Equal(6, tasks.Count)
                ' tasks is a zero-based List, so index 0 is the project's first task, whose
                ' Number2 holds the quantity 2.
                Assert.Equal(2.0, tasks(0).Number2)
                Dim sales = New GarbeBex.QuoteSalesManager().LoadQuoteSales()
                Assert.StartsWith("Quote7-", sales.QuoteId)
                ' Each line's total is quantity times unit price: 2 × 8000 = 16000 and 1 × 1000 =
                ' 1000.
                Assert.Equal({16000D, 1000D}, sales.Lines.Select(Function(l) l.LineSalesTotal))
                Assert.True(File.Exists(Path.Combine(AddinSession.WorkingFolder, "QuoteSales.xlsx")))
                Assert.Equal({37.5D, 20D}, New GarbeBex.QuoteMarginManager().LoadQuoteMargin().Lines.Select(Function(l) l.MarginPercent))
                Assert.True(File.Exists(Path.Combine(AddinSession.WorkingFolder, "QuoteMargin.xlsx")))
                Assert.Contains("|Success|", LastAudit())
                ' Before the message, the audit line ends with the quote id and then 2, the same
                ' count as the sales lines.
                Assert.EndsWith("|" & sales.QuoteId & "|2|Quote import completed.", LastAudit())
            End Sub)
    End Sub

    <Fact>
    Public Sub ImportMargins_RefusedWithoutQuoteRole_CancelledFileDialogImportsNothing()
        WithQuoteImportUsers({"someone.else"},
            Sub()
                ' Only the refusal message is expected: the role check fails before any file
                ' dialog opens.
                Dialogs.Expect(Dialogs.Press("permission to import quote margins", "OK"))
                Assert.False(GarbeBex.QuoteImportWorkflow.ImportQuoteAndGenerateProject())
                Assert.True(Dialogs.AllUsed)
                Assert.Contains("|Denied|", LastAudit())
            End Sub)
        ' With "*" as the only listed user, the run gets as far as the file dialog, so the current
        ' user passes the check.
        WithQuoteImportUsers({"*"},
            Sub()
                Dim pj = TestProjects.NewProject()
                Dialogs.Expect(Dialogs.Press("Select Quote File", "Cancel"))
                Assert.False(GarbeBex.QuoteImportWorkflow.ImportQuoteAndGenerateProject())
                ' Unexpected is empty: pressing Cancel ended the import without any further
                ' dialog.
                Assert.Empty(Dialogs.Unexpected)
                Assert.Contains("|Canceled|", LastAudit())
                ' The active project gains no tasks when the file dialog is cancelled.
                Assert.Equal(0, pj.Tasks.Count)
            End Sub)
    End Sub
End Class
