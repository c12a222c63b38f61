Imports System.Runtime.Serialization
Imports BridaTor.VM
Imports GalaSoft.MvvmLight.Ioc

''' <summary>
''' The providers report to the status bar of ViewModelLocator.Main. A real MainWindowVM builds
''' every tool pane, some of which hold WPF imaging types that Mono lacks, so the tests hand the
''' locator one whose constructor has not run: its status properties work as usual. The tests that
''' read the status share the collection "Main status", so that they do not run at the same time.
''' </summary>
Friend Module MainStatus
    Friend Sub Install()
        SyncLock GetType(MainStatus)
            If SimpleIoc.Default.IsRegistered(Of MainWindowVM)() AndAlso SimpleIoc.Default.ContainsCreated(Of MainWindowVM)() Then Exit Sub
            If SimpleIoc.Default.IsRegistered(Of MainWindowVM)() Then SimpleIoc.Default.Unregister(Of MainWindowVM)()
            Dim main = CType(FormatterServices.GetUninitializedObject(GetType(MainWindowVM)), MainWindowVM)
            SimpleIoc.Default.Register(Of MainWindowVM)(Function() main)
        End SyncLock
    End Sub
End Module
