Imports System.IO
Imports Xunit
Imports Bricscad.ApplicationServices

Public Class StartupTests

    <Fact>
    Public Sub HostLoadsPluginAndAnswersUnknownCommand()
        Dim ExiCod As Integer
        ' The script text goes to the host, and the exit code comes back through ExiCod.
        Dim OutTxt As String = HostRun.Run("FOO" & vbLf, ExiCod)
        Assert.Contains("MapWorks 1.0 (64bit) for BricsCAD Loaded.", OutTxt)
        Assert.Contains("Unknown command ""FOO""", OutTxt)
        Assert.DoesNotContain("; error", OutTxt)
        Assert.Equal(0, ExiCod)
    End Sub

    <Fact>
    Public Sub HostKnowsEveryCommandRunsUngatedAndRefusesGated()
        Dim ExiCod As Integer
        ' DS_UnitConvert is answered with 2 and then 10, after which DrwBufZon is run.
        Dim OutTxt As String = HostRun.Run("DS_UnitConvert" & vbLf & "2" & vbLf & "10" & vbLf & "DrwBufZon" & vbLf, ExiCod)
        Assert.Contains("321 commands, 1 Lisp functions", OutTxt)
        ' Feet to the drawing's metres; the converted value goes to the command line.
        Assert.Contains("Resulting Scale Factor: 0.3048", OutTxt)
        ' 3.048 is 10 × 0.3048.
        Assert.Contains("Command: 3.048", OutTxt)
        ' DrwBufZon is the gated command, and it must be refused without an error.
        Assert.Contains("DS> Module not licensed.", OutTxt)
        Assert.Equal(0, ExiCod)
    End Sub

    ''' <summary>Initialize runs, as in the host, where no entry assembly is seen.</summary>
    <Fact>
    Public Sub InitializeRegistersAutoloadMenuAndOverrules()
        ' The new domain loads assemblies from HostRun.OutDir without shadow copies.
        Dim DomSet As New AppDomainSetup With {.ApplicationBase = HostRun.OutDir, .ShadowCopyFiles = "false"}
        Dim CadDom As AppDomain = AppDomain.CreateDomain("BricsCAD", Nothing, DomSet)
        ' InitInDomain runs inside the new domain. Its results come back only through SetData and
        ' GetData.
        CadDom.DoCallBack(AddressOf InitInDomain)
        Assert.EndsWith("TorneTix.dll", CStr(CadDom.GetData("Loader")))
        Assert.Equal(1, CInt(CadDom.GetData("Managed")))
        Assert.Contains("MapWorks", CStr(CadDom.GetData("Menus")))
        Assert.True(CBool(CadDom.GetData("Overruling")))
        Assert.Contains("Loaded.", CStr(CadDom.GetData("Output")))
        ' The domain is unloaded only after every value has been read.
        AppDomain.Unload(CadDom)
    End Sub

    Private Shared Sub InitInDomain()
        Dim OutTxt As New StringWriter()
        ' Console output is redirected before Initialize, so the load banner is captured.
        Console.SetOut(OutTxt)
        Dim AppObj As New TorneTix.AppStartup()
        AppObj.Initialize()
        ' The registry key lives under the active editor's full product key, followed by
        ' \Applications\MapWorks.
        Dim SysKey As String = TorneTix.SupExtEditor.ProductKeyFull(TorneTix.SupExtEditor.ActEdt()) & "\Applications\MapWorks"
        Dim LodKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SysKey)
        AppDomain.CurrentDomain.SetData("Loader", CStr(LodKey.GetValue("LOADER")))
        AppDomain.CurrentDomain.SetData("Managed", LodKey.GetValue("MANAGED"))
        Dim MenNam As New List(Of String)
        ' Menu groups are read late-bound, and their names are joined with commas for the Contains
        ' check.
        For Each MenGrp As Object In Application.AcadApplication.MenuGroups
            MenNam.Add(MenGrp.Name)
        Next
        AppDomain.CurrentDomain.SetData("Menus", String.Join(",", MenNam))
        AppDomain.CurrentDomain.SetData("Overruling", Teigha.Runtime.Overrule.Overruling)
        AppDomain.CurrentDomain.SetData("Output", OutTxt.ToString())
    End Sub

End Class
