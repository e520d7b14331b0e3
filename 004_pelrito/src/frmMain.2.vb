Imports System.Windows.Forms
Imports System.Threading

Partial Public Class frmMain : Inherits System.Windows.Forms.Form

End Class
