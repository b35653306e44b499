' Runs a paged, editable people grid on top of PeopleRepository. On the first request it makes
' sure the table exists and binds the grid. Each later grid event first adjusts the grid's edit
' index, footer or page, then re-reads every record through GetData. Insert and update both build
' a clsPeople from the textboxes of the item that raised the command. ItemDataBound formats the
' nullable date of birth on each bound row.
Imports System.Web.UI.WebControls

Partial Public Class _Default
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' One repository per page instance; each of its data methods opens and closes the connection
    ''' itself, so the page never manages the connection.
    ''' </summary>
    Dim adp As New PeopleRepository

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Wired with AddHandler rather than Handles; it must be attached before any DataBind so
        ' that dates are formatted on every bind.
        AddHandler dgX.ItemDataBound, AddressOf dgX_ItemDataBound
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip this because each grid event handler calls GetData itself after changing
        ' edit or page state.
        If (Not IsPostBack) Then
            ' CreateTable also returns True when the table already exists, so repeat visits still
            ' bind.
            If (Me.adp.CreateTable) Then
                Call GetData()
            Else
                litX.Text = Me.adp.WriteMsg("Error creating SQLite databsae", "msg")
            End If
        End If
    End Sub

    Private Sub GetData()

        ' collPeople returns Nothing only on a read error, which leaves the grid as it was; an
        ' empty table gives an empty Collection that still binds.
        Dim oColl As Collection = Me.adp.collPeople

        If (Not oColl Is Nothing) Then
            dgX.DataSource = oColl
            ' Example: 12 rows with PageSize 10 shows the pager, while exactly 10 rows hides it.
            dgX.DataBind()
            'show pager or not
            dgX.PagerStyle.Visible = (oColl.Count > dgX.PageSize)
        End If

    End Sub

    Private Sub dgX_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgX.CancelCommand
        ' -1 leaves edit mode, and the footer hidden during editing comes back.
        dgX.EditItemIndex = -1
        dgX.ShowFooter = True
        Call GetData()
    End Sub

    Private Sub dgX_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgX.EditCommand
        ' ItemIndex is the row's position on the current page, which is what EditItemIndex
        ' expects.
        dgX.EditItemIndex = e.Item.ItemIndex
        dgX.ShowFooter = False
        Call GetData()
    End Sub

    Private Sub dgX_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgX.ItemCommand

        Dim ID As Integer
        ' ToLower lets markup command names match in any case; other commands fall through to the
        ' rebind below.
        Select Case (e.CommandName.ToLower)
            Case "delete"
                ' DataKeys is indexed by row position on the current page and yields that row's
                ' ID.
                ID = dgX.DataKeys(e.Item.ItemIndex)
                If (Me.adp.DeletePeople(ID)) Then
                    ' Going back to page 0 keeps CurrentPageIndex in range when the delete reduces
                    ' the page count.
                    dgX.CurrentPageIndex = 0
                    litX.Text = Me.adp.WriteMsg("Item deleted successfully.", "msg")
                Else
                    litX.Text = Me.adp.WriteMsg("There has been an error deleting this item.", "err")
                End If

            Case "insert"

                Dim cls As clsPeople
                Dim sLastName As TextBox = e.Item.FindControl("sLastName")
                Dim sFirstName As TextBox = e.Item.FindControl("sFirstName")
                Dim sDOB As TextBox = e.Item.FindControl("sDOB")

                cls = New clsPeople
                cls.sLastName = sLastName.Text
                cls.sFirstName = sFirstName.Text

                ' Empty or unparseable date text leaves DateOfBirth unset, so it is stored as
                ' NULL.
                If (IsDate(sDOB.Text)) Then
                    cls.DateOfBirth = CDate(sDOB.Text)
                End If

                ' AddPeople returns the new row ID, or 0 on failure.
                If (Me.adp.AddPeople(cls) = 0) Then
                    litX.Text = Me.adp.WriteMsg("There has been an error adding this item.", "err")
                Else
                    litX.Text = Me.adp.WriteMsg("Item added successfully.", "msg")
                End If

        End Select

        Call GetData()
    End Sub

    Private Sub dgX_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        ' DataItem is Nothing for header, footer and pager items, and those exit below.
        Dim cls As clsPeople = e.Item.DataItem
        Dim sDOB As String = ""

        If (cls Is Nothing) Then Exit Sub
        ' For example, 1966-03-12 is shown as 12-Mar-1966.
        If (cls.DateOfBirth.HasValue) Then sDOB = cls.DateOfBirth.Value.ToString("dd-MMM-yyyy")

        Select Case e.Item.ItemType
            Case ListItemType.EditItem
                CType(e.Item.FindControl("sDOB"), TextBox).Text = sDOB
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' Read-only rows put the formatted date into the third cell.
                e.Item.Cells(2).Text = sDOB
        End Select

    End Sub

    Private Sub dgX_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgX.PageIndexChanged
        dgX.CurrentPageIndex = e.NewPageIndex
        dgX.ShowFooter = True
        Call GetData()
    End Sub

    Private Sub dgX_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgX.UpdateCommand

        Dim sLastName As TextBox = e.Item.FindControl("sLastName")
        Dim sFirstName As TextBox = e.Item.FindControl("sFirstName")
        Dim sDOB As TextBox = e.Item.FindControl("sDOB")

        Dim cls As New clsPeople

        ' The ID comes from the edited row's data key and becomes the WHERE key of the update.
        cls.ID = dgX.DataKeys(e.Item.ItemIndex)
        cls.sLastName = sLastName.Text
        cls.sFirstName = sFirstName.Text

        If (IsDate(sDOB.Text)) Then
            cls.DateOfBirth = CDate(sDOB.Text)
        End If

        If (Me.adp.UpdatePeople(cls)) Then
            litX.Text = Me.adp.WriteMsg("Item updated successfully.", "msg")
        Else
            litX.Text = Me.adp.WriteMsg("There has been an error updating this item.", "err")
        End If

        ' Edit mode ends whether the update succeeded or not.
        dgX.ShowFooter = True
        dgX.EditItemIndex = -1

        Call GetData()

    End Sub

End Class
