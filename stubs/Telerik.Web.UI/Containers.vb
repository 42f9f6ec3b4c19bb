' Stand-in for Telerik UI for ASP.NET AJAX: the controls that the pages declare but only hold,
' each a plain subclass of the nearest System.Web.UI class.
Public Class RadCodeBlock
    Inherits Control
End Class

Public Class RadScriptManager
    Inherits Control
End Class

Public Class RadAjaxManager
    Inherits Control
End Class

Public Class RadTabStrip
    Inherits WebControl
End Class

Public Class RadAjaxPanel
    Inherits Panel
End Class

Public Class RadPageView
    Inherits Panel
End Class

Public Class RadMultiPage
    Inherits Panel
End Class

Public Class RadAjaxLoadingPanel
    Inherits Panel
End Class

' Stand-in for Telerik's button: a submit button that posts back and raises Click.
Public Class RadButton
    Inherits Button
End Class
