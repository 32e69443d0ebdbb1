' Stand-in for Office's core assembly (office.dll, Microsoft.Office.Core): only the ribbon members
' that connect.vb uses. The Excel stand-in (stubs/ExcelHost) implements IRibbonUI and IRibbonControl.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub InvalidateControl(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface
End Namespace
