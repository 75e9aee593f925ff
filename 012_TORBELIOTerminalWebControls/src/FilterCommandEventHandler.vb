''' <summary>
''' Signature for handlers that receive the sender and a FilterCommandEventArgs.
''' </summary>
Public Delegate Sub FilterCommandEventHandler(ByVal sender As Object, ByVal e As FilterCommandEventArgs)
