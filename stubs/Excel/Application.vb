' Stand-in for Microsoft.Office.Interop.Excel: Application (ProgId "Excel.Application"), Workbooks,
' Workbook and Sheets. A workbook is a real .xlsx file, loaded and saved through ClosedXML.
Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>An Excel instance: the workbooks it has open and its file dialog.</summary>
    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As New Workbooks()

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        ''' <summary>Whether the instance shows itself (there is no window here; the setting is kept).</summary>
        Public Property Visible As Boolean

        ''' <summary>Excel's prompts are on by default; this stand-in never prompts.</summary>
        Public Property DisplayAlerts As Boolean = True

        ''' <summary>Ends the instance: every open workbook is closed without saving.</summary>
        Public Sub Quit()
            For Each book In _workbooks.Items.ToArray()
                book.Close(False)
            Next
        End Sub

        ''' <summary>
        ''' Excel's Open dialog. FileFilter pairs a description with its patterns, comma-separated
        ''' ("Excel Files (*.xlsx), *.xlsx"). Returns the chosen path, or False when cancelled.
        ''' </summary>
        Public Function GetOpenFilename(Optional FileFilter As Object = Nothing, Optional FilterIndex As Object = Nothing,
                                        Optional Title As Object = Nothing) As Object
            Using dialog As New System.Windows.Forms.OpenFileDialog()
                Dim filter = If(IsOmitted(FileFilter), "All Files (*.*),*.*", CStr(FileFilter))
                dialog.Filter = String.Join("|", filter.Split(","c).Select(Function(part) part.Trim()))
                If Not IsOmitted(FilterIndex) Then dialog.FilterIndex = CInt(FilterIndex)
                If Not IsOmitted(Title) Then dialog.Title = CStr(Title)
                If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Return dialog.FileName
            End Using
            Return False
        End Function

        Friend Shared Function IsOmitted(value As Object) As Boolean
            Return value Is Nothing OrElse TypeOf value Is System.Reflection.Missing
        End Function
    End Class

    ''' <summary>The open workbooks of one instance, numbered from 1.</summary>
    Public Class Workbooks
        Friend ReadOnly Items As New List(Of Workbook)

        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                Return Items(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>A new workbook with one sheet, "Sheet1", not yet saved.</summary>
        Public Function Add() As Workbook
            Dim book As New XLWorkbook()
            book.Worksheets.Add("Sheet1")
            Return Opened(New Workbook(Me, book, Nothing, False))
        End Function

        ''' <summary>
        ''' Opens an .xlsx file. UpdateLinks, Format and Password have nothing to act on here:
        ''' external links are kept as stored, only .xlsx is read, and an encrypted file fails to load.
        ''' </summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing) As Workbook
            Dim fullPath = Path.GetFullPath(Filename)
            Return Opened(New Workbook(Me, New XLWorkbook(fullPath), fullPath, Not Application.IsOmitted([ReadOnly]) AndAlso CBool([ReadOnly])))
        End Function

        Private Function Opened(book As Workbook) As Workbook
            Items.Add(book)
            Return book
        End Function
    End Class

    ''' <summary>One open workbook.</summary>
    Public Class Workbook
        Friend ReadOnly Book As XLWorkbook
        Friend FullName As String
        Private ReadOnly _owner As Workbooks
        Private _readOnly As Boolean

        Friend Sub New(owner As Workbooks, book As XLWorkbook, fullName As String, isReadOnly As Boolean)
            _owner = owner
            Me.Book = book
            Me.FullName = fullName
            _readOnly = isReadOnly
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Book)
            End Get
        End Property

        ''' <summary>Closes the workbook, saving it first when SaveChanges is True. A closed workbook can't be used again.</summary>
        Public Sub Close(SaveChanges As Object)
            If Not _owner.Items.Contains(Me) Then Throw New COMException("The workbook has already been closed.", &H80010108)
            If Not Application.IsOmitted(SaveChanges) AndAlso CBool(SaveChanges) Then Save()
            _owner.Items.Remove(Me)
            Book.Dispose()
        End Sub

        ''' <summary>Saves to the file the workbook was opened from or last saved as.</summary>
        Public Sub Save()
            If _readOnly Then Throw New COMException("'" & Path.GetFileName(FullName) & "' is read-only. To keep the changes, save the workbook with a new name.", &H800A03EC)
            Book.SaveAs(FullName)
        End Sub

        ''' <summary>Saves to a new file, which the workbook is then tied to. ClosedXML writes the format of the
        ''' extension; the callers save .xlsx (xlOpenXMLWorkbook).</summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing)
            Dim fullPath = Path.GetFullPath(CStr(Filename))
            Book.SaveAs(fullPath)
            FullName = fullPath
            _readOnly = False
        End Sub
    End Class

    ''' <summary>The worksheets of a workbook, by position (from 1) or by name.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _book As XLWorkbook

        Friend Sub New(book As XLWorkbook)
            _book = book
        End Sub

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then Return New Worksheet(_book.Worksheet(CStr(Index)))
                Return New Worksheet(_book.Worksheet(CInt(Index)))
            End Get
        End Property

        ''' <summary>Adds a sheet named SheetN before the active sheet and makes it active, as Excel does.</summary>
        Public Function Add() As Object
            Dim active = _book.Worksheets.FirstOrDefault(Function(sheet) sheet.TabActive)
            Dim number = _book.Worksheets.Count + 1
            While _book.Worksheets.Contains("Sheet" & number)
                number += 1
            End While
            Dim added = _book.Worksheets.Add("Sheet" & number, If(active Is Nothing, 1, active.Position))
            added.SetTabActive()
            Return New Worksheet(added)
        End Function

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each sheet In _book.Worksheets.OrderBy(Function(candidate) candidate.Position)
                Yield New Worksheet(sheet)
            Next
        End Function
    End Class

End Namespace
