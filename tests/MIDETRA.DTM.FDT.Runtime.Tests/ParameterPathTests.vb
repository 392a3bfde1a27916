''' <summary>
''' Checks the path helpers of CRTParameterPath. Combining two absolute paths joins them with a
''' single separator. GetParentDirectory climbs one directory per call, keeps the trailing separator
''' and stops at the root "/". The Supply methods add a separator only when it is missing, and
''' RemoveTrailingSeparator leaves a lone "/" in place.
''' </summary>
Public Class ParameterPathTests

    <Fact>
    Public Sub PathsCombineAndClimbOneDirectoryAtATime()
        Dim sPath As String = CRTParameterPath.CombinePaths("/Device", "/Sensor/Range")
        Assert.Equal("/Device/Sensor/Range", sPath)
        Assert.Equal("/Device/Sensor/", CRTParameterPath.GetParentDirectory(sPath))
        Assert.Equal("/Device/", CRTParameterPath.GetParentDirectory("/Device/Sensor/"))
        Assert.Equal("/", CRTParameterPath.GetParentDirectory("/Device/"))
        Assert.Equal("/", CRTParameterPath.GetParentDirectory("/"))
    End Sub

    <Fact>
    Public Sub SeparatorsAreAddedOnceAndTheRootKeepsItsOwn()
        Dim sPath As String = "Device"
        CRTParameterPath.SupplyLeadingSeparator(sPath)
        CRTParameterPath.SupplyTrailingSeparator(sPath)
        CRTParameterPath.SupplyTrailingSeparator(sPath)
        Assert.Equal("/Device/", sPath)
        CRTParameterPath.RemoveTrailingSeparator(sPath)
        Assert.Equal("/Device", sPath)
        Dim sRoot As String = ""
        CRTParameterPath.SupplyLeadingSeparator(sRoot)
        CRTParameterPath.RemoveTrailingSeparator(sRoot)
        Assert.Equal("/", sRoot)
    End Sub

End Class
