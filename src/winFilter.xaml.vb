' Dialog that lists roles as title-cased check boxes and lets the user choose among them. Callers
' add roles with AddRole before showing it, and each box starts from the state stored for its
' lower-cased role in clsCommon.RoleDict. OK writes every box's state back to RoleDict and
' rebuilds the selected list that GetSelectedRoles returns.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for winFilter.xaml
''' </summary>
Public Class winFilter
    Private m_SelectedRoles As New List(Of String)
    Private m_AvailableRoles As New List(Of String)
    Private m_NumRoles As Integer
    ''' <summary>
    ''' Fixed en-US casing rules, so title-casing does not vary with the user's culture.
    ''' </summary>
    Private m_ti As TextInfo = New CultureInfo("en-US").TextInfo

    Public ReadOnly Property NumRoles() As Integer
        Get
            Return m_NumRoles
        End Get
    End Property

    Public Sub AddRole(ByVal Role As String)
        Try
            ' Repeated roles are ignored, so NumRoles counts distinct roles; this check is
            ' case-sensitive while RoleDict is indexed in lower case.
            If m_AvailableRoles.Contains(Role) = False Then
                Dim chk As CheckBox = New CheckBox
                chk.Content = m_ti.ToTitleCase(Role)
                chk.IsChecked = clsCommon.RoleDict(Role.ToLower)
                spRoles.Children.Add(chk)
                AddHandler chk.Checked, AddressOf Checkbox_Checked
                AddHandler chk.Unchecked, AddressOf Checkbox_Unchecked
                m_NumRoles += 1
                m_AvailableRoles.Add(Role)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub Checkbox_Checked(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = sender
        ' Stores the title-cased content, not the role text passed to AddRole.
        m_SelectedRoles.Add(chk.Content)
    End Sub

    Private Sub Checkbox_Unchecked(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = sender
        m_SelectedRoles.Remove(chk.Content)
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' Cleared and rebuilt from the boxes so the list matches their final states, whatever the
        ' Checked and Unchecked events added before.
        m_SelectedRoles.Clear()

        ' Every child of spRoles is expected to be a CheckBox, as AddRole is what fills it.
        For Each chk As CheckBox In spRoles.Children
            clsCommon.RoleDict(CStr(chk.Content).ToLower) = chk.IsChecked
            If chk.IsChecked Then
                m_SelectedRoles.Add(chk.Content)
            End If
        Next
        Me.DialogResult = True
    End Sub
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub cmnuCheckAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCheckAll.Click
        Try
            ' Setting IsChecked raises Checked or Unchecked for each box that changes state.
            For index = 0 To spRoles.Children.Count - 1
                CType(spRoles.Children(index), CheckBox).IsChecked = True
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuUncheckAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuUncheckAll.Click
        Try
            For index = 0 To spRoles.Children.Count - 1
                CType(spRoles.Children(index), CheckBox).IsChecked = False
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Function GetSelectedRoles() As List(Of String)
        Return m_SelectedRoles
    End Function

End Class
