''' <summary>
''' The add-in's link to the licence manager: MainLM asks it for the feature's licence and keeps its
''' answer for CheckOnLicense, LicenseInfoForm and MiscMsgForm.
''' </summary>
Module modLMInterface

    Structure LMLicenseInfo
        Dim LMError As Boolean
        Dim ErrorNum As Integer
        Dim NumberDaysLeft As Integer
        Dim TypeOfLicense As Integer
        Dim Locked As Boolean
        Dim ShowMessage As Boolean
        Dim StandaloneLicense As Boolean
        Dim locking_crit As Integer
        Dim locking_code As String
        Dim ServerName As String
        Dim num_licenses As Integer
    End Structure

    Friend Const FeatureName As String = "CydeRen"
    Friend Const LicenseVersion As String = "2019.0"

    Friend LMLicense As LMLicenseInfo
    ''' <summary>
    ''' Handle of the licence held; 0 when none was granted.
    ''' </summary>
    Friend LMHandle As Integer
    Friend KeyFound As Boolean
    Friend TypeOfLicense As String = ""

    Friend Sub MainLM()
        LMLicense = New LMLicenseInfo
        LMHandle = LicenseManager.RequestLicense(FeatureName, LicenseVersion)
        LMLicense.LMError = (LMHandle = 0)
        KeyFound = (LMHandle <> 0)
        CheckOnLicense()
    End Sub

    Friend Sub ReleaseLicense()
        LMHandle = 0
        KeyFound = False
    End Sub

End Module
