' Debian's HDF5 library is built without thread safety: the test classes that write and read .hdf files run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>
' Every loaded feature layer watches its source file; Linux allows a user 128 inotify instances in all, which the
' geometries this process loads would pass. No test here is about reloading on a change.
<Assembly: NoSourceFileWatching>

Public NotInheritable Class NoSourceFileWatchingAttribute
    Inherits Xunit.Sdk.BeforeAfterTestAttribute
    Public Overrides Sub Before(methodUnderTest As Reflection.MethodInfo)
        RasMapperLib.SharedData.ListenForSourceFileChanges = False
    End Sub
End Class
