' Stand-in glue for the Windows registry's shared view across processes. Mono's file-backed registry
' keeps each key in a per-process cache (Microsoft.Win32.KeyHandler): a value that another process
' writes later is never seen, and a process that writes saves its stale copy of the whole key. On Mono
' this writes out and drops that cache every 200 ms, so each read goes to the files again; on Windows
' (no KeyHandler) it does nothing. Linked into the engine and the client.
Namespace Global.Microsoft.Win32
    Friend Module RegistrySync
        Private mTimer As Global.System.Threading.Timer

        Friend Sub Start()
            Dim HandlerType As Type = GetType(Object).Assembly.GetType("Microsoft.Win32.KeyHandler")
            If HandlerType Is Nothing OrElse mTimer IsNot Nothing Then Exit Sub
            Dim Flags As Global.System.Reflection.BindingFlags = Global.System.Reflection.BindingFlags.Static Or Global.System.Reflection.BindingFlags.NonPublic
            Dim ByDir As Global.System.Collections.Hashtable = HandlerType.GetField("dir_to_handler", Flags).GetValue(Nothing)
            Dim ByKey As Global.System.Collections.Hashtable = HandlerType.GetField("key_to_handler", Flags).GetValue(Nothing)
            Dim Flush As Global.System.Reflection.MethodInfo = HandlerType.GetMethod("Flush", Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.Public Or Global.System.Reflection.BindingFlags.NonPublic)
            mTimer = New Global.System.Threading.Timer(Sub()
                                             SyncLock HandlerType
                                                 For Each Handler As Object In ByDir.Values
                                                     Flush.Invoke(Handler, Nothing)
                                                 Next
                                                 ByDir.Clear()
                                                 ByKey.Clear()
                                             End SyncLock
                                         End Sub, Nothing, 200, 200)
        End Sub
    End Module
End Namespace
