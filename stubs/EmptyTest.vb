' Stand-in for the product's probe class "selravio.empty_test", which is not part of this
' source. CLI.vb only creates it to see that interactive mode can be used.
<System.Runtime.InteropServices.ProgId("selravio.empty_test")>
Public Class EmptyTest
End Class
