''' <summary>
''' Stand-in for the licence manager (licence server) that modLMInterface talks to; the real one can't
''' be had. It always refuses: no licence is found for any feature.
''' </summary>
Module LicenseManager

    ''' <summary>
    ''' Asks for a licence of the feature and version; returns its handle, 0 when refused.
    ''' </summary>
    Friend Function RequestLicense(ByVal feature As String, ByVal version As String) As Integer
        Return 0
    End Function

End Module
