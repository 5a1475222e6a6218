' Dialog that edits mail server settings (server name, port, account address, password and SSL
' flag) and can send a test message with them before they are accepted. The constructor loads the
' current values into dependency properties bound by the window. The password is the exception: it
' lives in the pbPassword PasswordBox and is copied into EmailPassword only when OK runs, so
' cancelling keeps the password that was passed in. The test command and the OK command share the
' same required-field checks. Only OK reports which check failed through ErrorMessage, and only
' the test also needs a valid test recipient address.
Imports System.Windows

Namespace Views
    Public Class EmailSettings
        Inherits Window

        Public lspecFile As String

        Public Shared ReadOnly ErrorMessageProperty As DependencyProperty = _
       DependencyProperty.Register("ErrorMessage", GetType(String), _
       GetType(EmailSettings))

        Public Shared ReadOnly ServerNameProperty As DependencyProperty = _
            DependencyProperty.Register("ServerName", GetType(String), _
            GetType(EmailSettings))

        ''' <summary>
        ''' Port is held as text and only checked for being non-empty; it reaches Tools.SendMail as
        ''' that string.
        ''' </summary>
        Public Shared ReadOnly PortProperty As DependencyProperty = _
            DependencyProperty.Register("Port", GetType(String), _
            GetType(EmailSettings))

        Public Shared ReadOnly EmailAddressProperty As DependencyProperty = _
            DependencyProperty.Register("EmailAddress", GetType(String), _
            GetType(EmailSettings))

        ''' <summary>
        ''' EmailPassword does not follow typing in the PasswordBox; it keeps the constructor value
        ''' until OkCommand_Execute copies pbPassword.Password into it.
        ''' </summary>
        Public Shared ReadOnly EmailPasswordProperty As DependencyProperty = _
            DependencyProperty.Register("EmailPassword", GetType(String), _
            GetType(EmailSettings))

        Public Shared ReadOnly UseSSLProperty As DependencyProperty = _
            DependencyProperty.Register("UseSSL", GetType(Boolean), _
            GetType(EmailSettings))

        Public Shared ReadOnly TestEmailAddressProperty As DependencyProperty = _
            DependencyProperty.Register("TestEmailAddress", GetType(String), _
            GetType(EmailSettings))

        Public Property ErrorMessage() As String
            Get
                Return GetValue(ErrorMessageProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ErrorMessageProperty, value)
            End Set
        End Property

        Public Property [ServerName]() As String
            Get
                Return GetValue(ServerNameProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ServerNameProperty, value)
            End Set
        End Property

        Public Property Port() As String
            Get
                Return GetValue(PortProperty)
            End Get
            Set(ByVal value As String)
                SetValue(PortProperty, value)
            End Set
        End Property

        Public Property [EmailAddress]() As String
            Get
                Return GetValue(EmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetValue(EmailAddressProperty, value)
            End Set
        End Property

        Public Property EmailPassword() As String
            Get
                Return GetValue(EmailPasswordProperty)
            End Get
            Set(ByVal value As String)
                SetValue(EmailPasswordProperty, value)
            End Set
        End Property

        Public Property UseSSL() As Boolean
            Get
                Return GetValue(UseSSLProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(UseSSLProperty, value)
            End Set
        End Property

        Public Property TestEmailAddress() As String
            Get
                Return GetValue(TestEmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetValue(TestEmailAddressProperty, value)
            End Set
        End Property
        Private Sub Window_Closed(ByVal sender As Object, e As EventArgs)
            ' Clearing the DataContext on close detaches the window's bindings from its own
            ' properties and commands.
            Me.DataContext = Nothing
        End Sub

        Public ReadOnly Property SendTestEmailCommand() As System.Windows.Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf SendTestEmailCommand_Execute, AddressOf SendTestEmailCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enables the test button silently, without setting ErrorMessage, once a server, a port, a
        ''' valid account address, a password and a valid test address are all present; the password
        ''' is read from the PasswordBox, so unaccepted edits count.
        ''' </summary>
        Private Function SendTestEmailCommand_CanExecute(ByVal obj As Object) As Boolean

            If String.IsNullOrEmpty(Me.ServerName) Then
                Return False
            ElseIf String.IsNullOrEmpty(Me.Port) Then
                Return False
            ElseIf Not Tools.ValidateEmailAddress(Me.EmailAddress) Then
                Return False
            ElseIf String.IsNullOrEmpty(pbPassword.Password) Then
                Return False
            ElseIf Not Tools.ValidateEmailAddress(Me.TestEmailAddress) Then
                Return False
            Else
                Return True
            End If

        End Function

        Private Sub SendTestEmailCommand_Execute(ByVal obj As Object)
            Try
                ' Sends with the values currently on screen, including the PasswordBox text,
                ' whether or not they have been accepted with OK.
                Tools.SendMail(EmailAddress, Me.TestEmailAddress, "Test Email From GarbeRen", "This is a test From GarbeRen", Nothing, Me.ServerName, Me.Port, Me.pbPassword.Password, Me.UseSSL)


                MessageBox.Show("Success, please check inbox for '" & Me.TestEmailAddress & "'.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Catch ex As Exception
                ' Any failure from sending is shown as its message and swallowed, so the dialog
                ' stays open for corrections.
                MsgBox(ex.Message)
            End Try
        End Sub

        Public ReadOnly Property OkCommand() As System.Windows.Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the test command, OK ignores TestEmailAddress, so settings can be accepted
        ''' without a test recipient; the first failing check sets ErrorMessage and the later checks
        ''' are not evaluated.
        ''' </summary>
        Private Function OkCommand_CanExecute(ByVal obj As Object) As Boolean

            If String.IsNullOrEmpty(Me.ServerName) Then
                Me.ErrorMessage = "Please enter host Server Name."
                Return False
            ElseIf String.IsNullOrEmpty(Me.Port) Then
                Me.ErrorMessage = "Please enter Port number."
                Return False
            ElseIf Not Tools.ValidateEmailAddress(Me.EmailAddress) Then
                Me.ErrorMessage = "Invliad email address."
                Return False
            ElseIf String.IsNullOrEmpty(pbPassword.Password) Then
                Me.ErrorMessage = "Please enter email Password."
                Return False
            End If

            Me.ErrorMessage = ""

            Return True
        End Function

        Private Sub OkCommand_Execute(ByVal sel As Models.OptSel)
            ' The PasswordBox cannot be bound, so its text is copied here, before DialogResult
            ' closes the dialog, which makes the accepted password available from EmailPassword
            ' afterwards.
            Me.EmailPassword = Me.pbPassword.Password
            Me.DialogResult = True
            Close()
        End Sub

        Public ReadOnly Property CancelCommand() As System.Windows.Input.ICommand
            Get
                Return New Helpers.RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
            End Get
        End Property

        Private Function CancelCommand_CanExecute(ByVal obj As Object) As Boolean

            Return True
        End Function

        Private Sub CancelCommand_Execute(ByVal sel As Models.OptSel)
            Close()
        End Sub

        Public Sub New(ByVal _ServerName As String, ByVal _Port As String, ByVal _EmailAddress As String, ByVal _Password As String, ByVal _UseSSL As Boolean)
            Me.InitializeComponent()
            ' Starting ErrorMessage as an empty string gives the bound message text a value before
            ' any validation has run.
            Me.ErrorMessage = ""
            Me.ServerName = _ServerName
            Me.Port = _Port
            Me.EmailAddress = _EmailAddress
            Me.EmailPassword = _Password
            Me.UseSSL = _UseSSL
            ' PasswordBox.Password is not a dependency property and cannot be bound, so it is
            ' filled directly; it and EmailPassword start from the same value.
            Me.pbPassword.Password = _Password
            Me.DataContext = Me
        End Sub
    End Class
End Namespace
