' Stand-in for the client of the maker's licence server, which can't be had. Like any licence
' server stand-in it always refuses: each TestPinAsync call completes once, with no error and a
' Result that names the key as not valid, so the trial stays in force.
Imports System.ComponentModel

Namespace serviceValidate
    Public Class ValidatePinClient
        Public Event TestPinCompleted As EventHandler(Of TestPinCompletedEventArgs)

        Public Sub TestPinAsync(pin As String)
            Dim operation As AsyncOperation = AsyncOperationManager.CreateOperation(Nothing)
            ' The trimmed key and this suffix, less any " Is Valid", never read back as the key.
            operation.PostOperationCompleted(Sub(state) RaiseEvent TestPinCompleted(Me, New TestPinCompletedEventArgs(pin.Trim() & " Is Not Valid")), Nothing)
        End Sub
    End Class

    Public Class TestPinCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public ReadOnly Property Result As String

        Public Sub New(result As String)
            MyBase.New(Nothing, False, Nothing)
            Me.Result = result
        End Sub
    End Class
End Namespace
