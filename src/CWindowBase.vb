' Base window that gives each derived window the entry assembly's icon and centres it on its
' owner. It also implements INotifyPropertyChanged, raising PropertyChanged from either a string
' or a lambda naming the property.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Linq.Expressions

Public Class CWindowBase
        Inherits Window
        Implements INotifyPropertyChanged

        Public Sub New()
            MyBase.New()

            ' FullName starts with the simple name, so "MyApp, Version=..." yields "MyApp", which
            ' is then used to address its icon.ico resource.
            Dim assemblyName = System.Reflection.Assembly.GetEntryAssembly.FullName.Split(",")(0)

            Dim uri As New Uri("pack://application:,,,/" & assemblyName & ";component" & "/icon.ico")
            Icon = BitmapFrame.Create(uri)
            WindowStartupLocation = WindowStartupLocation.CenterOwner


        End Sub

        Private Sub CWindowBase_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub raisePropertyChanged(PropName As String)

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropName))

        End Sub

        Protected Sub raisePropertyChanged(PropName As Expression(Of Func(Of Object)))
            Dim memberName = ""

            ' A lambda returning a reference-type property has a MemberExpression body. A
            ' value-type property such as an Integer is boxed to Object, which wraps the member in
            ' a Convert UnaryExpression. Any other body, such as a method call, throws.
            If TypeOf PropName.Body Is System.Linq.Expressions.MemberExpression Then
                memberName = DirectCast(PropName.Body, System.Linq.Expressions.MemberExpression).Member.Name
            ElseIf TypeOf PropName.Body Is System.Linq.Expressions.UnaryExpression Then
                memberName = DirectCast(DirectCast(PropName.Body, System.Linq.Expressions.UnaryExpression).Operand,
                                        System.Linq.Expressions.MemberExpression).Member.Name
            Else
                Throw New System.NotSupportedException(PropName.Body.ToString())
            End If

            raisePropertyChanged(memberName)

        End Sub

    End Class
