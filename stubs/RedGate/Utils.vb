' Stand-in for the schema-compare engine's shared utilities: status reporting and the
' encodings a saved script can use.

Namespace RedGate.Shared.Utils

    Public Class StatusEventArgs
        Inherits EventArgs

        Public Sub New(message As String, percentage As Integer)
            Me.Message = message
            Me.Percentage = percentage
        End Sub

        Public ReadOnly Property Message As String
        ' -1 when not known.
        Public ReadOnly Property Percentage As Integer
    End Class

    Public Delegate Sub StatusEventHandler(sender As Object, e As StatusEventArgs)

    Friend Module StatusReport
        Friend Sub Report(handler As StatusEventHandler, sender As Object, message As String, percentage As Integer)
            If handler IsNot Nothing Then handler(sender, New StatusEventArgs(message, percentage))
        End Sub
    End Module

End Namespace

Namespace RedGate.Shared.Utils.IO

    Public Enum EncodingType
        UTF8Encoding
    End Enum

End Namespace
