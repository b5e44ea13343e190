' Lets a PasswordBox's text be data-bound through the attached Password property, since
' PasswordBox.Password is not a dependency property. Setting Attach to True subscribes to the
' box's PasswordChanged event, which copies the typed text into Password, while a new Password
' value from a binding is written back into the box. The private IsUpdating flag suppresses that
' write-back when the box itself is the source of the change.
Imports System.Windows
Imports System.Windows.Controls

Public Class PasswordHelper
  Public Shared ReadOnly AttachProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("Attach",
      GetType(Boolean), GetType(PasswordHelper),
      New PropertyMetadata(False, AddressOf Attach))
  ''' <summary>
  ''' The metadata carries no two-way flag, so a binding must ask for Mode=TwoWay for typed text to
  ''' reach its source.
  ''' </summary>
  Public Shared ReadOnly PasswordProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("Password",
      GetType(String), GetType(PasswordHelper),
      New FrameworkPropertyMetadata(String.Empty,
        AddressOf OnPasswordPropertyChanged))
  Private Shared ReadOnly IsUpdatingProperty As DependencyProperty =
    DependencyProperty.RegisterAttached("IsUpdating",
    GetType(Boolean), GetType(PasswordHelper))

  Public Shared Function GetAttach(ByVal dp As DependencyObject) As Boolean
    Return CBool(dp.GetValue(AttachProperty))
  End Function

  Public Shared Function GetPassword(ByVal dp As DependencyObject) As String
    Return CStr(dp.GetValue(PasswordProperty))
  End Function

  Public Shared Sub SetAttach(ByVal dp As DependencyObject, ByVal value As Boolean)
    dp.SetValue(AttachProperty, value)
  End Sub

  Public Shared Sub SetPassword(ByVal dp As DependencyObject, ByVal value As String)
    dp.SetValue(PasswordProperty, value)
  End Sub

  Private Shared Sub Attach(ByVal sender As DependencyObject,
    ByVal e As DependencyPropertyChangedEventArgs)
    Dim pb As PasswordBox = TryCast(sender, PasswordBox)
    If pb Is Nothing Then
      Return
    End If
    ' Removing on the old value and adding on the new one pairs each subscription with an
    ' unsubscription when Attach turns False.
    If (CBool(e.OldValue)) Then
      RemoveHandler pb.PasswordChanged, AddressOf PasswordChanged
    End If
    If (CBool(e.NewValue)) Then
      AddHandler pb.PasswordChanged, AddressOf PasswordChanged
    End If
  End Sub

  Private Shared Function GetIsUpdating(ByVal dp As DependencyObject) As Boolean
    Return CBool(dp.GetValue(IsUpdatingProperty))
  End Function

  Private Shared Sub OnPasswordPropertyChanged(ByVal sender As DependencyObject,
    ByVal e As DependencyPropertyChangedEventArgs)
    Dim pb As PasswordBox = TryCast(sender, PasswordBox)
    ' The handler is detached while Password is assigned, so this assignment does not raise
    ' PasswordChanged and loop back into SetPassword.
    RemoveHandler pb.PasswordChanged, AddressOf PasswordChanged
    If (Not GetIsUpdating(pb)) Then
      pb.Password = CStr(e.NewValue)
    End If
    AddHandler pb.PasswordChanged, AddressOf PasswordChanged
  End Sub

  Private Shared Sub PasswordChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
    Dim pb As PasswordBox = TryCast(sender, PasswordBox)
    ' OnPasswordPropertyChanged runs synchronously inside SetPassword and sees IsUpdating True, so
    ' typing "ab" stores "ab" without reassigning the box.
    SetIsUpdating(pb, True)
    SetPassword(pb, pb.Password)
    SetIsUpdating(pb, False)
  End Sub

  Private Shared Sub SetIsUpdating(ByVal dp As DependencyObject, ByVal value As Boolean)
    dp.SetValue(IsUpdatingProperty, value)
  End Sub
End Class
