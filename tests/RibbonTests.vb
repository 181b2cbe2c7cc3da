Imports Xunit
Imports Microsoft.Office.Core

Public Class RibbonTests
    <Fact>
    Public Sub RibbonXmlHasOneButtonPerCallbackAndNamesOnlyCallbacksThatExist()
        Dim xml = XDocument.Parse(New Open_XL.rbnOpenXL().GetCustomUI("Microsoft.Excel.Workbook"))
        Dim actions = xml.Descendants().Where(Function(e) e.Name.LocalName = "button").Select(Function(e) e.Attribute("onAction").Value)
        ' Callbacks are the public methods of rbnOpenXL whose only parameter is an IRibbonControl;
        ' equal sorted lists mean each button names a distinct existing callback and none goes
        ' unused.
        Dim callbacks = GetType(Open_XL.rbnOpenXL).GetMethods().Where(Function(m) m.GetParameters().Select(Function(p) p.ParameterType).SequenceEqual({GetType(IRibbonControl)})).Select(Function(m) m.Name)
        Assert.Equal(109, actions.Distinct().Count())
        Assert.Equal(callbacks.OrderBy(Function(n) n), actions.OrderBy(Function(n) n))
        Assert.NotNull(GetType(Open_XL.rbnOpenXL).GetMethod(xml.Root.Attribute("onLoad").Value, {GetType(IRibbonUI)}))
    End Sub

    <Fact>
    Public Sub StartupHandsTheExcelApplicationToTheRoutines()
        Open("<sheet name='Sheet1'><c r='A1' v='abc'/></sheet>")
        Click("ChangeUCase")
        ' The add-in's shared oEXA must be the very application Session started it in, and the
        ' routine must act on its active sheet.
        Assert.Same(App, Open_XL.ThisAddIn.oEXA)
        Assert.Equal("ABC", Cell("A1").Value)
    End Sub
End Class
