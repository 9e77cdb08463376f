' Stand-in for the licence library. There is no licence server here, so every check refuses: no key,
' setting, date or call makes it answer what the plug-in's LicenseCheck accepts.
Public Class LicenseOptions
    Public Property AppPath As String
    Public Property iCode As String
    Public Property ProductName As String
    Public Property ProductVersion As Version
    Public Property SpecialKey As String
    Public Property TrialMode As License.TrialMode
    Public Property TrialLimit As Integer
End Class

Public Class License
    Public Enum TrialMode
        OneHourPerActualRun
    End Enum

    Public ReadOnly Property Options As LicenseOptions

    Private Sub New(options As LicenseOptions)
        Me.Options = options
    End Sub

    Public Shared Function NewLicense(options As LicenseOptions, key As String) As License
        Return New License(options)
    End Function

    ''' <summary>Always refuses, with no trial time left.</summary>
    Public Function CheckLicenseOrTrial(showDialog As Boolean, ByRef remaining As Integer, silent As Boolean) As String
        remaining = 0
        Return "No licence for " & Options.ProductName
    End Function
End Class
