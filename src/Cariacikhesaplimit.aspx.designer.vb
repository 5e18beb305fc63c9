Option Strict On
Option Explicit On


Partial Public Class Cariacikhesaplimit
Inherits System.Web.UI.Page

End Class
