''' <summary>
''' These delegates are separate types from those with the same name in RenveRex.elibom. They
''' are not interchangeable, even where signatures look alike.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")> _
Public Delegate Sub generateTokenCompletedEventHandler(ByVal sender As Object, ByVal e As generateTokenCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")> _
Public Delegate Sub sendMessageCompletedEventHandler(ByVal sender As Object, ByVal e As sendMessageCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.33440")> _
Public Delegate Sub sendMessageOnlineCompletedEventHandler(ByVal sender As Object, ByVal e As sendMessageOnlineCompletedEventArgs)
