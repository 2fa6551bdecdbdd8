Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports garleDor.Abstracts
Imports garleDor.Interfaces

''' <summary>
''' Interaction logic for OptimizationHelper.xaml
''' </summary>
Public NotInheritable Class OptimizationHelper
    Inherits UserControl
    Implements IDisposable

    ''' <summary>
    ''' Set by any call to Dispose(Boolean), whether or not disposing is True, so later calls skip
    ''' clearing the references.
    ''' </summary>
    Private dIsposed As Boolean

    ''' <summary>
    ''' Raised first in the button handler; a handler that sets Cancel to True stops everything
    ''' else, including the saved-position load and OnFormClosed.
    ''' </summary>
    Public Event OnBeforeOpen(ByRef Cancel As Boolean)
    Public Event OnCancelled()
    Public Event OnFormClosed()
    Public Event OnUpdated()

    Public Property PropertyName As String

    ''' <summary>
    ''' Both this and PropertyName must be set before UpdateIndicator or the button click, because
    ''' both read TargetObject directly.
    ''' </summary>
    Public Property TargetObject As ISupportOptimizations

    Friend Sub UpdateIndicator()
        ToolTip1.Visibility = System.Windows.Visibility.Visible
        ' The indicator stays hidden unless an optimization exists for this property.
        If TargetObject.OptimizationExist(PropertyName) Then
            ' The result of HasSettingsAndEnabled is turned into a visibility by
            ' UIHelper.ToVisibilityHidden.
            ImageIndicator.Visibility = UIHelper.ToVisibilityHidden(TargetObject.Optimizations(PropertyName).HasSettingsAndEnabled())
        Else
            ImageIndicator.Visibility = System.Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub btnManageCOnditions_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnManageCOnditions.Click
        Dim lvCancel As Boolean = False
        RaiseEvent OnBeforeOpen(lvCancel)
        If lvCancel Then Return

        ' Holds "width,height,top,left" in invariant culture, as written at the end of this
        ' handler, or Nothing before the first save.
        Dim lvLastPos As String = MasterHolder.GetMaster.Applications.IO("OptimizationHelper_LastPosition", Nothing)
        Dim lvOptimize As New OptimizeDialog
        With lvOptimize
            .MinWidth = 400
            .MinHeight = 400
            .Width = .MinWidth
            .Height = .MinHeight
            ' With MinWidth equal to MaxWidth and MinHeight equal to MaxHeight, WPF layout keeps
            ' the window at 400 by 400 even when a saved Width or Height differs.
            .MaxWidth = .MinWidth
            .MaxHeight = .MinHeight
            ' A missing or malformed saved position is ignored, and values parsed before the
            ' failing one stay applied.
            Try
                If lvLastPos <> Nothing Then
                    ' For example, "420,400,120,300" gives Width 420, Height 400, Top 120 and Left
                    ' 300.
                    .Width = Double.Parse(lvLastPos.Split(CChar(","))(0), Globalization.CultureInfo.InvariantCulture)
                    .Height = Double.Parse(lvLastPos.Split(CChar(","))(1), Globalization.CultureInfo.InvariantCulture)
                    .Top = Double.Parse(lvLastPos.Split(CChar(","))(2), Globalization.CultureInfo.InvariantCulture)
                    .Left = Double.Parse(lvLastPos.Split(CChar(","))(3), Globalization.CultureInfo.InvariantCulture)
                End If
            Catch
            End Try


            If Me.TargetObject.OptimizationExist(Me.PropertyName) Then
                ' The dialog edits a copy, so a cancelled dialog leaves the stored optimization
                ' untouched.
                .Setting = CType(CType(Me.TargetObject.Optimizations(Me.PropertyName), SuperSubBaseAbstract).Copy, OptimizationSetting)
            End If
            ' The property name is set on the dialog's Setting whether it was copied above or not.
            .Setting.PropertyName = Me.PropertyName

            ' GetTitle reads the Display attribute from this reflected property.
            .PropertyMemberInfo = SuperSubBaseAbstract.GetPropertyInfo(Me.TargetObject, Me.PropertyName)

            .Title = "Optimize "
            .SettingTitle = GetTitle(.PropertyMemberInfo)
        End With
        lvOptimize.EnsureVisible()
        lvOptimize.InitialForm()
        ' ShowDialog returns a nullable Boolean; only True takes this branch, and False or Nothing
        ' raises OnCancelled.
        If lvOptimize.ShowDialog Then


            ' An invalid setting leaves the optimizations unchanged and raises no OnUpdated,
            ' though the position save, OnFormClosed and the indicator refresh below still run.
            If lvOptimize.Setting.IsValid Then
                ' Removing first lets a valid result without settings clear the optimization, and
                ' keeps Add from meeting an existing key.
                Me.TargetObject.Optimizations.Remove(Me.PropertyName)

                If lvOptimize.Setting.HasSettings Then
                    ' Another copy is stored so the target holds no reference to the disposed
                    ' dialog's setting.
                    Me.TargetObject.Optimizations.Add(Me.PropertyName, CType(CType(lvOptimize.Setting, SuperSubBaseAbstract).Copy, OptimizationSetting))
                End If
                ' Only targets deriving from SuperBaseAbstract get a change notification for
                ' "Optimizations".
                If TypeOf Me.TargetObject Is SuperBaseAbstract Then
                    CType(Me.TargetObject, SuperBaseAbstract).NotifyChange("Optimizations")
                End If
                RaiseEvent OnUpdated()
            End If
        Else
            RaiseEvent OnCancelled()
        End If

        ' The position is saved after both OK and cancel, in the same order the parse above reads
        ' it back.
        MasterHolder.GetMaster.Applications.IO("OptimizationHelper_LastPosition", Nothing) = lvOptimize.Width.ToString(Globalization.CultureInfo.InvariantCulture) & "," & lvOptimize.Height.ToString(Globalization.CultureInfo.InvariantCulture) & "," & lvOptimize.Top.ToString(Globalization.CultureInfo.InvariantCulture) & "," & lvOptimize.Left.ToString(Globalization.CultureInfo.InvariantCulture)
        lvOptimize.Dispose()
        lvOptimize = Nothing
        RaiseEvent OnFormClosed()
        ' Runs after every close, including cancel.
        Me.UpdateIndicator()

    End Sub

    ''' <summary>
    ''' Looks up the Display attribute with inheritance enabled and uses its Name when that gives a
    ''' value.
    ''' </summary>
    Public Function GetTitle(ByVal e As PropertyInfo) As String
        Dim lvAtt As DisplayAttribute = Nothing
        Dim lvVal As String = Nothing
        If Attribute.IsDefined(e, GetType(DisplayAttribute), True) Then
            lvAtt = CType(Attribute.GetCustomAttribute(e, GetType(DisplayAttribute), True), DisplayAttribute)
            lvVal = lvAtt.Name
        End If
        ' Fallback when no Display name is set, e.g. "Stop_Loss" becomes "Stop Loss".
        If lvVal = Nothing Then lvVal = e.Name.Replace("_", " ")
        Return lvVal

    End Function

    ''' <summary>
    ''' Only clears the target and property name references; the dialog is disposed separately in
    ''' the click handler.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not dIsposed Then
            If disposing Then

                TargetObject = Nothing
                PropertyName = Nothing
            End If
        End If
        dIsposed = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose

        ' SuppressFinalize follows Dispose(True), so the runtime skips finalization of this
        ' control.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

End Class
