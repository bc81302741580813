Option Strict On
Option Explicit On


Partial Public Class _defaultMain

    '''<summary>
    '''designerPlaceholderDeclaration declaration.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Private designerPlaceholderDeclaration As Object


End Class
