Option Strict On
Option Explicit On


Partial Public Class [Global]
    Inherits System.Web.HttpApplication

End Class
