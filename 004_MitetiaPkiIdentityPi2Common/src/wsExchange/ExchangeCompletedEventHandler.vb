' Delegate type for completion handlers of an asynchronous Exchange call.
Namespace wsExchange
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1038.0")>
Public Delegate Sub ExchangeCompletedEventHandler(ByVal sender As Object, ByVal e As ExchangeCompletedEventArgs)
End Namespace
