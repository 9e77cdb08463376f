' Startup and license setup for the plug-in inside AutoCAD. Init first builds the shared license,
' then prints a welcome line to the active document's command line, built from string-table text
' and assembly metadata. InitializeLicense activates two JTBW_AutoCAD helpers and builds the
' License with the same string-table value. GetAssemblyInfo supplies the product name, version and
' company name used by both steps.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.PlottingServices
Namespace AlviRio
Public Class StartUp_Class_1

    ''' <summary>
    ''' Shared license object; it stays Nothing until InitializeLicense has run.
    ''' </summary>
    Public Shared JTBW_License As License

    Public Shared Sub Terminate()

    End Sub
    Private Shared Doc As Document
    Private Shared _Dbase As Database
    Private Shared xlPrm As PlotReactorManager
    Public Shared Sub Init()
        InitializeLicense()

        ' The license is set up even when no drawing is open; the welcome message needs the active
        ' document's Editor, so it is skipped when there is none.
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then Exit Sub
        ShowWelcomeMessage()
    End Sub
    Friend Shared Sub ShowWelcomeMessage()
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(StringTables.StringTable.GetString88() & GetAssemblyInfo.ProductName & StringTables.StringTable.GetString89() & GetAssemblyInfo.Version.ToString & StringTables.StringTable.GetString90() & GetAssemblyInfo.CompanyName & StringTables.StringTable.GetString91())
    End Sub
    Friend Shared Sub InitializeLicense()
        ' Both activations and the License.NewLicense call use the same GetString92 entry.
        JTBW_AutoCAD.Commons1.Activate(StringTables.StringTable.GetString92())
        JTBW_AutoCAD.Commons2.Activate(StringTables.StringTable.GetString92())

        ' Product name and version come from the executing assembly's attributes, so the license
        ' follows whatever those attributes hold at build time; trial mode and the limit of 30 are
        ' fixed here.
        JTBW_License = License.NewLicense( _
                                    New LicenseOptions() With {
                                    .AppPath = My.Application.Info.DirectoryPath,
                                    .iCode = StringTables.StringTable.GetString93(),
                                    .ProductName = GetAssemblyInfo.ProductName, .ProductVersion = GetAssemblyInfo.Version, .SpecialKey = StringTables.StringTable.GetString94(), _
                                    .TrialMode = License.TrialMode.OneHourPerActualRun, .TrialLimit = 30}, StringTables.StringTable.GetString92())

    End Sub
    Friend Shared Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        ' Builds a new AssemblyInfo on each call from the attributes of the executing assembly.
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function

End Class
End Namespace
