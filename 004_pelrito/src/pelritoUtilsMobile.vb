''' <summary>Device-side checks of k-mobile: the DDC build and its licence, the phone.</summary>
Public Module pelritoUtilsMobile

    ''' <summary>A DDC build: the company set up on the device is DDC.</summary>
    Public Function isDDCversion() As Boolean
        Return pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("DDC")
    End Function

    ''' <summary>The DDC licence check. No licence key exists here, so no build passes it.</summary>
    Public Function isDDCLicensedVersion() As Boolean
        Return False
    End Function

    ''' <summary>Phone signal quality ("" = unknown) and strength (0 = unknown): no phone here.</summary>
    Public Sub GetPhoneStatus(ByRef sQuality As String, ByRef iStrength As Integer)
        sQuality = ""
        iStrength = 0
    End Sub

End Module
