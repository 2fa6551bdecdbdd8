' Shared WPF helpers for visibility, enabling and title casing. They also build list entries from
' enum values and titles, and find combo entries by their Tag. GetListItemByEnum and
' GetListBoxItemByEnum give each entry a title-cased Content, with underscores turned into spaces,
' and a Tag holding the value's integer as a string. FindComboIndex, SetComboIndex and
' RemoveComboIndex then match entries by comparing Tag with the given value.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls

Public NotInheritable Class UIHelper

    Friend Function ColorsLime() As Media.Color
        Return Media.Color.FromArgb(255, 0, 255, 0)
    End Function

    Friend Shared Function IsVisible(e As Visibility) As Boolean
        Return (e = Visibility.Visible)
    End Function

    ''' <summary>
    ''' Collapsed frees the layout space, while ToVisibilityHidden below keeps it.
    ''' </summary>
    Friend Shared Function ToVisibilityCollasped(e As Boolean) As Visibility
        Return If(e, Visibility.Visible, Visibility.Collapsed)
    End Function
    Friend Shared Function ToVisibilityHidden(e As Boolean) As Visibility
        Return If(e, Visibility.Visible, Visibility.Hidden)
    End Function

    ''' <summary>
    ''' Late-bound, so e must expose a settable Background. An alpha of 1 is nearly invisible but
    ''' non-null, so WPF still hit-tests the area, which it does not do for a null background.
    ''' </summary>
    Friend Shared Sub MakeHitTestable(e As Object)

        e.Background = New Media.SolidColorBrush(Media.Color.FromArgb(CByte(1),
                   CByte(255),
                   CByte(255),
                   CByte(255)))
    End Sub


    Friend Shared Function WordToTitleCase(t As String)
        ' The culture is fixed, so results do not depend on the user's settings. A null or empty
        ' input gives "", and ToTitleCase leaves words that are entirely upper case unchanged.
        Return If(String.IsNullOrEmpty(t), "", (New CultureInfo("en-US", False)).TextInfo.ToTitleCase(t))
    End Function

    ''' <summary>
    ''' Splits on single spaces only. For example, "in  app" gives the pieces "in", "" and "app" and
    ''' returns "In  App", keeping the double space. The trims drop the leading seed space. A null
    ''' input fails at Trim.
    ''' </summary>
    Friend Shared Function WordsToTitleCase(t As String)

        Dim Result As String = " "
        t = t.Trim
        Dim tmp() = t.Split(" "c)
        For Each v As String In tmp
            Result &= " " & WordToTitleCase(v)

        Next

        Return Result.Trim

    End Function

    Friend Shared Function GetListItem(Title As String, tag As Object) As System.Windows.Controls.ComboBoxItem

        Dim combo As New System.Windows.Controls.ComboBoxItem
        combo.IsSelected = False
        combo.Content = WordsToTitleCase(Title.ToString.Replace("_", " "))
        combo.Tag = tag
        Return combo

    End Function

    Friend Shared Function GetListItemByEnum(t As Object) As System.Windows.Controls.ComboBoxItem

        Dim combo As New System.Windows.Controls.ComboBoxItem
        combo.IsSelected = False
        combo.Content = WordsToTitleCase(t.ToString.Replace("_", " "))
        ' The value must be a boxed enum with an Integer underlying type. For example, value 3
        ' gives the Tag "3".
        combo.Tag = DirectCast(t, Integer).ToString
        Return combo

    End Function

    Friend Shared Function GetListBoxItemByEnum(t As Object) As MenuItemExtended

        Dim combo As New MenuItemExtended
        combo.Content = WordsToTitleCase(t.ToString.Replace("_", " "))
        combo.Tag = DirectCast(t, Integer).ToString
        Return combo

    End Function

    Friend Shared Function GetEnumerator(t As Type) As FieldInfo()

        ' For an enum type this gives one field per member, which callers parse back by name.
        Return t.GetFields(BindingFlags.Public Or BindingFlags.Static)

    End Function

    Friend Shared Sub Enable(c As Control)

        c.IsEnabled = True

    End Sub

    Friend Shared Sub Show(c As Control)

        c.Visibility = Windows.Visibility.Visible

    End Sub

    Friend Shared Sub Hide(c As Control)

        c.Visibility = Windows.Visibility.Collapsed

    End Sub

    Friend Shared Sub Disable(c As Control)

        c.IsEnabled = False

    End Sub

    Friend Shared Sub SetComboIndex(c As System.Windows.Controls.ComboBox, value As Object)

        Dim index = FindComboIndex(c, value)

        ' When no entry matches, the current selection is left untouched.
        If index > -1 Then

            c.SelectedIndex = index
            c.SelectedItem = c.Items(index)

        End If

    End Sub

    Friend Shared Sub RemoveComboIndex(c As System.Windows.Controls.ComboBox, value As Object)

        Dim index = FindComboIndex(c, value)

        If index > -1 Then

            c.Items.RemoveAt(index)

        End If

    End Sub

    Friend Shared Function FindComboIndex(c As System.Windows.Controls.ComboBox, value As Object) As Integer

        Dim result As Boolean, index As Integer
        ' An empty combo gives -1 at once.
        If c.Items.Count = 0 Then Return -1
        index = -1

        ' For example, with Tags "0", "1" and "2" and value "2", the loop stops at index 2.
        For Each item In c.Items

            index = index + 1

            If TypeOf (item) Is System.Windows.Controls.ComboBoxItem Then

                ' Object comparison is late-bound, so value should be of the same kind as the
                ' string Tags the builders above assign.
                If DirectCast(item, System.Windows.Controls.ComboBoxItem).Tag = value Then

                    result = True
                    Exit For

                End If

            Else

                ' The search stops at the first entry that is not a ComboBoxItem and then returns
                ' -1, even if a later entry would match.
                Exit For

            End If

        Next

        Return If(result, index, -1)

    End Function

End Class
