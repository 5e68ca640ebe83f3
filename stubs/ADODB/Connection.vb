' Stand-in for ADODB (classic ADO) as used with the ACE OLEDB provider on Excel workbooks:
' Connection, Command, Parameters, Parameter and the enums the add-in uses.
Namespace Global.ADODB

    ''' <summary>A connection to one .xlsx workbook, given by an ACE connection string.</summary>
    Public Class Connection
        Friend WorkbookPath As String
        Friend FirstRowHasNames As Boolean
        Private _state As ObjectStateEnum

        Public ReadOnly Property State As Integer
            Get
                Return _state
            End Get
        End Property

        ''' <summary>
        ''' Data Source names the workbook; "HDR=NO" in Extended Properties makes the first row data
        ''' (columns are then F1, F2, ...). A missing workbook raises &amp;H80040E37, as ACE does.
        ''' </summary>
        Public Sub Open(ConnectionString As String)
            Dim settings As New Data.Common.DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dim source As Object = Nothing, extended As Object = Nothing
            settings.TryGetValue("Data Source", source)
            settings.TryGetValue("Extended Properties", extended)
            If source Is Nothing OrElse Not File.Exists(CStr(source)) Then
                Throw New COMException("The Microsoft Access database engine could not find the file '" & CStr(source) & "'.", &H80040E37)
            End If
            WorkbookPath = CStr(source)
            FirstRowHasNames = Not CStr(extended).Replace(" ", "").ToUpperInvariant().Contains("HDR=NO")
            _state = ObjectStateEnum.adStateOpen
        End Sub

        Public Sub Close()
            _state = ObjectStateEnum.adStateClosed
        End Sub
    End Class

    ''' <summary>A query with "?" placeholders, filled from Parameters in order.</summary>
    Public Class Command
        Private ReadOnly _parameters As New Parameters()

        Public Property ActiveConnection As Object
        Public Property CommandText As String

        Public ReadOnly Property Parameters As Parameters
            Get
                Return _parameters
            End Get
        End Property

        ''' <summary>Placeholders are filled by position; the value is matched as text (adVarWChar input).</summary>
        Public Function CreateParameter(Name As String, Type As DataTypeEnum, Direction As ParameterDirectionEnum, Size As Integer, Value As Object) As Parameter
            Return New Parameter(Value)
        End Function
    End Class

    Public Class Parameters
        Friend ReadOnly Items As New List(Of Parameter)

        Public Sub Append([Object] As Object)
            Items.Add(DirectCast([Object], Parameter))
        End Sub
    End Class

    ''' <summary>An input value for a "?" placeholder.</summary>
    Public Class Parameter
        Friend ReadOnly Value As Object

        Friend Sub New(value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockReadOnly = 1
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum DataTypeEnum
        adVarWChar = 202
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

End Namespace
