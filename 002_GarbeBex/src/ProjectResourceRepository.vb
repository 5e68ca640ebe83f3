' Keeps an in-memory list of ProjectResource snapshots read from the active Project file, lets
' callers look them up and edit them, and writes edits back. LoadAll fills the list from the COM
' resources, mapping custom text fields 30 and 29 (falling back to Text1 and Text2) and
' Flag1/Flag2 into each snapshot's Fields dictionary. SaveAll writes name, initials, type, those
' two text fields and the two flags back to rows matched by Id. Lookups and EnsureNoDuplicateUPNs
' search only the cached list, so LoadAll or Create must run first. Setters change only the
' snapshot until SaveAll is called.
Imports Microsoft.Office.Interop.MSProject

Public Class ProjectResourceRepository

    ''' <summary>
    ''' Custom text field numbers; the text field helpers map only 1 to 30, so any other index reads
    ''' as empty and writes nothing.
    ''' </summary>
    Private Const PlannerUpnTextFieldIndex As Integer = 30
    Private Const PlannerAdObjectIdTextFieldIndex As Integer = 29
    ''' <summary>
    ''' Cast to PjResourceTypes on save, so these must stay valid values of that enumeration.
    ''' </summary>
    Private Const ResourceTypeWorkCode As Integer = 0
    Private Const ResourceTypeMaterialCode As Integer = 1


    ''' <summary>
    ''' LoadAll returns this same list instance, so a caller holding it sees every later Clear, Add
    ''' and Remove.
    ''' </summary>
    Private ReadOnly _resources As List(Of ProjectResource)

    Public Sub New()
        _resources = New List(Of ProjectResource)()
    End Sub

    Public Function LoadAll() As List(Of ProjectResource)
        Dim proj As Project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        ' Clearing first makes a reload replace the cache rather than append to it.
        _resources.Clear()

        For Each comRes As Object In proj.Resources
            ' Blank rows in the Resources collection come back as Nothing and get no cache entry.
            If comRes Is Nothing Then Continue For

            Dim r As New ProjectResource()
            r.Id = CInt(comRes.ID)
            r.Name = CStr(comRes.Name)
            r.Initials = CStr(comRes.Initials)
            r.ResourceTypeCode = CInt(comRes.Type)


            Dim upn As String = GetResourceTextField(comRes, PlannerUpnTextFieldIndex)
            If String.IsNullOrWhiteSpace(upn) Then upn = CStr(comRes.Text1)
            Dim objectId As String = GetResourceTextField(comRes, PlannerAdObjectIdTextFieldIndex)
            If String.IsNullOrWhiteSpace(objectId) Then objectId = CStr(comRes.Text2)
            r.Fields("Planner / AD UPN") = upn
            r.Fields("AD Object ID") = objectId
            r.Fields("Created by Planner Sync") = comRes.Flag1
            r.Fields("Identity Updated from AD") = comRes.Flag2
            r.PrimaryEmail = NormalizeEmail(upn)

            _resources.Add(r)
        Next

        Return _resources
    End Function

    Public Sub SaveAll(resources As List(Of ProjectResource))
        Dim proj As Project = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        For Each r In resources
            ' The cached Id is used as the collection index, so Ids must still match the current
            ' rows; ResolveDuplicateResources keeps them aligned after deletions.
            Dim comRes = proj.Resources(r.Id)
            If comRes Is Nothing Then Continue For

            comRes.Name = r.Name
            comRes.Initials = r.Initials
            comRes.Type = CType(r.ResourceTypeCode, PjResourceTypes)
            ' Writes go only to fields 30 and 29, so a value read through the Text1/Text2 fallback
            ' is found in the custom field on the next load.
            SetResourceTextField(comRes, PlannerUpnTextFieldIndex, Convert.ToString(r.Fields("Planner / AD UPN")))
            SetResourceTextField(comRes, PlannerAdObjectIdTextFieldIndex, Convert.ToString(r.Fields("AD Object ID")))
            comRes.Flag1 = r.Fields("Created by Planner Sync")
            comRes.Flag2 = r.Fields("Identity Updated from AD")
        Next
    End Sub

    ''' <summary>
    ''' With no blank guard, a blank upn returns the first cached resource whose stored UPN is
    ''' blank, or Nothing.
    ''' </summary>
    Public Function FindByUPN(upn As String) As ProjectResource
        Dim normalized As String = NormalizeEmail(upn)

        ' The first match in cache order wins.
        For Each r In _resources
            Dim current = NormalizeEmail(Convert.ToString(r.Fields("Planner / AD UPN")))

            If String.Equals(current, normalized, StringComparison.OrdinalIgnoreCase) Then
                Return r
            End If
        Next

        Return Nothing
    End Function

    Public Function FindByPrimaryEmail(email As String) As ProjectResource
        Dim normalized = NormalizeEmail(email)
        ' Blank input returns Nothing instead of matching resources that have no email.
        If String.IsNullOrWhiteSpace(normalized) Then Return Nothing

        For Each r In _resources
            Dim current = NormalizeEmail(r.PrimaryEmail)

            If String.Equals(current, normalized, StringComparison.OrdinalIgnoreCase) Then
                Return r
            End If
        Next

        Return Nothing
    End Function

    Public Function Create() As ProjectResource
        Dim proj As Project = ProjectAppContext.Instance.GetActiveProjectOrThrow()
        ' The row is added to the Project file at once, before any SaveAll; the snapshot takes the
        ' Id, name and initials Project assigns to it.
        Dim comRes = proj.Resources.Add("TEMP")

        Dim r As New ProjectResource() With {
        .Id = CInt(comRes.ID),
        .Name = CStr(comRes.Name),
        .Initials = CStr(comRes.Initials)
    }
        r.Fields("Planner / AD UPN") = ""
        r.Fields("AD Object ID") = ""
        r.Fields("Created by Planner Sync") = False
        r.Fields("Identity Updated from AD") = False
        r.PrimaryEmail = String.Empty
        ' Only the snapshot gets the work type; the row keeps whatever Project gave it until
        ' SaveAll.
        r.ResourceTypeCode = ResourceTypeWorkCode

        _resources.Add(r)
        Return r
    End Function

    Public Sub SetUPN(res As ProjectResource, upn As String)
        res.Fields("Planner / AD UPN") = upn
        res.PrimaryEmail = NormalizeEmail(upn)
    End Sub

    Public Sub SetPrimaryEmail(res As ProjectResource, email As String)
        ' Unlike SetUPN, the normalized value goes into both places.
        Dim normalized = NormalizeEmail(email)
        res.PrimaryEmail = normalized
        res.Fields("Planner / AD UPN") = normalized
    End Sub

    Public Sub SetADObjectId(res As ProjectResource, objectId As String)
        res.Fields("AD Object ID") = objectId
    End Sub

    Public Sub SetCreatedByPlannerSync(res As ProjectResource, value As Boolean)
        res.Fields("Created by Planner Sync") = value
    End Sub

    Public Sub SetIdentityUpdatedFromAD(res As ProjectResource, value As Boolean)
        res.Fields("Identity Updated from AD") = value
    End Sub

    Public Sub SetResourceAsAiMaterial(res As ProjectResource)
        ' Nothing is ignored rather than throwing.
        If res Is Nothing Then Return

        res.ResourceTypeCode = ResourceTypeMaterialCode
        res.Fields("DispatchType") = "AI"

    End Sub
    Public Sub SetResourceAsWork(res As ProjectResource)
        If res Is Nothing Then Return
        res.ResourceTypeCode = ResourceTypeWorkCode
        res.Fields("DispatchType") = "Human"
    End Sub

    ''' <summary>
    ''' Only the type code is checked; the DispatchType entry plays no part.
    ''' </summary>
    Public Function IsAiMaterialResource(res As ProjectResource) As Boolean
        If res Is Nothing Then Return False

        Return res.ResourceTypeCode = ResourceTypeMaterialCode


    End Function

    Public Sub SetDisplayName(res As ProjectResource, newName As String)
        ' The AD flag is set only when the name actually changes, so passing the current name
        ' leaves the flag as it was.
        If res.Name <> newName Then
            res.Name = newName
            res.Fields("Identity Updated from AD") = True
        End If
    End Sub

    Public Sub SetInitials(res As ProjectResource, newInitials As String)
        ' Same rule as SetDisplayName: the flag is set only on a real change.
        If res.Initials <> newInitials Then
            res.Initials = newInitials
            res.Fields("Identity Updated from AD") = True
        End If
    End Sub

    Public Sub EnsureNoDuplicateUPNs()
        Dim uniqueResources As New Dictionary(Of String, ProjectResource)()

        ' A copy is enumerated because ResolveDuplicateResources removes items from _resources,
        ' which would break enumeration of the live list.
        For Each res In New List(Of ProjectResource)(_resources)
            Dim upn = NormalizeEmail(Convert.ToString(res.Fields("Planner / AD UPN")))

            ' Blank UPNs never count as duplicates.
            If upn = "" Or upn Is Nothing Then Continue For

            If uniqueResources.ContainsKey(upn) Then
                ResolveDuplicateResources(uniqueResources(upn), res)
            Else
                uniqueResources(upn) = res
            End If
        Next
    End Sub
    Private Sub ResolveDuplicateResources(primary As ProjectResource, duplicate As ProjectResource)
        Dim proj = ProjectAppContext.Instance.GetActiveProjectOrThrow()

        ' The task repository gets this instance, so it shares the same cache; work moves before
        ' the delete, while the duplicate's Id still points at its row.
        Dim taskRepo As New ProjectTaskRepository(Me)
        taskRepo.ReassignAllWork(duplicate, primary)

        Dim comRes = proj.Resources(duplicate.Id)
        If comRes IsNot Nothing Then
            comRes.Delete()
            ' Deleting a row renumbers the rows after it, so cached Ids move down to match.
            For Each r In _resources
                ' For example, deleting Id 4 turns Id 7 into 6 and leaves Id 3 alone.
                If r IsNot duplicate AndAlso r.Id > duplicate.Id Then r.Id -= 1
            Next
        End If

        ' The snapshot leaves the cache even when no matching row was found.
        _resources.Remove(duplicate)

    End Sub
    ''' <summary>
    ''' Takes the upper-cased first character of each word. "Mary-Jane O'Neil" splits into Mary,
    ''' Jane, O and Neil, giving "MJON".
    ''' </summary>
    Public Function ProjectDefaultInitials(displayName As String) As String


        Dim parts() As String = SplitOnWhitespaceAndPunctuation(displayName)
        Dim initials As String = ""

        For Each p In parts
            ' A leading separator yields an empty first part, so " Ann Lee" still gives "AL".
            If p.Length > 0 Then
                initials += UCase(p(0))
            End If
        Next

        Return initials
    End Function
    ''' <summary>
    ''' Each text field is a separate late-bound property, so the index is dispatched by hand; late
    ''' binding on Object needs Option Strict Off.
    ''' </summary>
    Private Shared Function GetResourceTextField(comRes As Object, index As Integer) As String
        Select Case index
            Case 1 : Return Convert.ToString(comRes.Text1)
            Case 2 : Return Convert.ToString(comRes.Text2)
            Case 3 : Return Convert.ToString(comRes.Text3)
            Case 4 : Return Convert.ToString(comRes.Text4)
            Case 5 : Return Convert.ToString(comRes.Text5)
            Case 6 : Return Convert.ToString(comRes.Text6)
            Case 7 : Return Convert.ToString(comRes.Text7)
            Case 8 : Return Convert.ToString(comRes.Text8)
            Case 9 : Return Convert.ToString(comRes.Text9)
            Case 10 : Return Convert.ToString(comRes.Text10)
            Case 11 : Return Convert.ToString(comRes.Text11)
            Case 12 : Return Convert.ToString(comRes.Text12)
            Case 13 : Return Convert.ToString(comRes.Text13)
            Case 14 : Return Convert.ToString(comRes.Text14)
            Case 15 : Return Convert.ToString(comRes.Text15)
            Case 16 : Return Convert.ToString(comRes.Text16)
            Case 17 : Return Convert.ToString(comRes.Text17)
            Case 18 : Return Convert.ToString(comRes.Text18)
            Case 19 : Return Convert.ToString(comRes.Text19)
            Case 20 : Return Convert.ToString(comRes.Text20)
            Case 21 : Return Convert.ToString(comRes.Text21)
            Case 22 : Return Convert.ToString(comRes.Text22)
            Case 23 : Return Convert.ToString(comRes.Text23)
            Case 24 : Return Convert.ToString(comRes.Text24)
            Case 25 : Return Convert.ToString(comRes.Text25)
            Case 26 : Return Convert.ToString(comRes.Text26)
            Case 27 : Return Convert.ToString(comRes.Text27)
            Case 28 : Return Convert.ToString(comRes.Text28)
            Case 29 : Return Convert.ToString(comRes.Text29)
            Case 30 : Return Convert.ToString(comRes.Text30)

            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' An index outside 1 to 30 falls through without writing anything.
    ''' </summary>
    Private Shared Sub SetResourceTextField(comRes As Object, index As Integer, value As String)
        Select Case index
            Case 1 : comRes.Text1 = value
            Case 2 : comRes.Text2 = value
            Case 3 : comRes.Text3 = value
            Case 4 : comRes.Text4 = value
            Case 5 : comRes.Text5 = value
            Case 6 : comRes.Text6 = value
            Case 7 : comRes.Text7 = value
            Case 8 : comRes.Text8 = value
            Case 9 : comRes.Text9 = value
            Case 10 : comRes.Text10 = value
            Case 11 : comRes.Text11 = value
            Case 12 : comRes.Text12 = value
            Case 13 : comRes.Text13 = value
            Case 14 : comRes.Text14 = value
            Case 15 : comRes.Text15 = value
            Case 16 : comRes.Text16 = value
            Case 17 : comRes.Text17 = value
            Case 18 : comRes.Text18 = value
            Case 19 : comRes.Text19 = value
            Case 20 : comRes.Text20 = value
            Case 21 : comRes.Text21 = value
            Case 22 : comRes.Text22 = value
            Case 23 : comRes.Text23 = value
            Case 24 : comRes.Text24 = value
            Case 25 : comRes.Text25 = value
            Case 26 : comRes.Text26 = value
            Case 27 : comRes.Text27 = value
            Case 28 : comRes.Text28 = value
            Case 29 : comRes.Text29 = value
            Case 30 : comRes.Text30 = value
        End Select
    End Sub
    Private Function SplitOnWhitespaceAndPunctuation(input As String) As String()
        ' \p{P} covers hyphens and apostrophes as well as other punctuation, so these split words
        ' too.
        Return System.Text.RegularExpressions.Regex.Split(input, "[\s\p{P}]+")
    End Function
    Private Function NormalizeEmail(value As String) As String
        ' Null and blank both become the empty string, so callers never get Nothing back.
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return value.Trim().ToLowerInvariant()
    End Function
End Class
