''' <summary>
''' Declares a public class that defines no members or behavior itself.
''' </summary>
Public Class frmTotalStation

End Class
