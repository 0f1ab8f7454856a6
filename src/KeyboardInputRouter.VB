Imports System.Reflection
Imports System.Windows.Forms

<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class KeyBinding
    Inherits Attribute

    Public keys As Keys

    Public Sub New(ByVal keys As Keys)
        Me.keys = keys
    End Sub

End Class

Public Class KeyboardInputRouter

    Public Delegate Sub CallKeyBinding()
    Public Delegate Sub CallKeyBindingWithInput(keys As Keys)

    Private _RegisteredBindings As New Dictionary(Of Keys, Action)
    Private _RegisteredModifierBindings As New Dictionary(Of Keys, Action(Of Keys))

    Public Sub AddKeyBinding(ByVal key As Keys, ByVal func As Action)
        _RegisteredBindings(key) = func
    End Sub

    Public Sub AddKeyBindingWithModifierInput(ByVal key As Keys, ByVal func As Action(Of Keys))
        _RegisteredModifierBindings(key) = func
    End Sub

    Public Sub RegisterAllKeyBindings(ByVal obj As Object)
        For Each m As MethodInfo In obj.GetType().GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            Dim paramsCount As Integer = m.GetParameters.Count
            Dim attributeArr As Attribute() = Attribute.GetCustomAttributes(m, GetType(KeyBinding))
            For Each attr As Attribute In attributeArr
                Dim kb As KeyBinding = CType(attr, KeyBinding)
                If paramsCount = 0 Then
                    AddKeyBinding(kb.keys, CType([Delegate].CreateDelegate(GetType(Action), obj, m), Action))
                ElseIf paramsCount = 1 Then
                    AddKeyBindingWithModifierInput(kb.keys, CType([Delegate].CreateDelegate(GetType(Action(Of Keys)), obj, m), Action(Of Keys)))
                Else
                    Throw New Exception("Cannot register keybinding for method " & m.Name & " - wrong number of parameters (" & paramsCount & ")")
                End If
            Next
        Next
    End Sub

    Public Sub HandleKeyEvent(ByVal e As KeyEventArgs)
        Dim keyData As Keys = e.KeyData
        Dim keyCode As Keys = e.KeyCode
        If _RegisteredBindings.ContainsKey(keyData) Then
            _RegisteredBindings(keyData).DynamicInvoke()
        ElseIf _RegisteredModifierBindings.ContainsKey(keyCode) Then
            Dim modifiers As Keys = keyData And Keys.Modifiers
            _RegisteredModifierBindings(keyCode).DynamicInvoke(modifiers)
        End If
    End Sub

End Class
