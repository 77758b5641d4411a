' Stand-in glue for the Windows registry's shared view across processes. Mono's file-backed registry
' keeps each key in a per-process cache (Microsoft.Win32.KeyHandler): a value that another process
' writes later is never seen, and a process that writes saves its stale copy of the whole key. On Mono
' this writes out each cached key every 200 ms and reads it from the files again; on Windows
' (no KeyHandler) it does nothing. Linked into the engine and the client.
Namespace Global.Microsoft.Win32
    Friend Module RegistrySync
        Private mTimer As Global.System.Threading.Timer

        Friend Sub Start()
            Dim HandlerType As Type = GetType(Object).Assembly.GetType("Microsoft.Win32.KeyHandler")
            If HandlerType Is Nothing OrElse mTimer IsNot Nothing Then Exit Sub
            Dim Flags As Global.System.Reflection.BindingFlags = Global.System.Reflection.BindingFlags.Instance Or Global.System.Reflection.BindingFlags.Public Or Global.System.Reflection.BindingFlags.NonPublic
            Dim ByDir As Global.System.Collections.Hashtable = HandlerType.GetField("dir_to_handler", Global.System.Reflection.BindingFlags.Static Or Global.System.Reflection.BindingFlags.NonPublic).GetValue(Nothing)
            Dim Values As Global.System.Reflection.FieldInfo = HandlerType.GetField("values", Flags)
            Dim Flush As Global.System.Reflection.MethodInfo = HandlerType.GetMethod("Flush", Flags)
            Dim Load As Global.System.Reflection.MethodInfo = HandlerType.GetMethod("Load", Flags)
            ' Each cached key writes out what this process changed, then reads the files again; the
            ' handlers stay, so keys that callers hold open remain valid.
            mTimer = New Global.System.Threading.Timer(Sub()
                                                           Dim Handlers As Object()
                                                           SyncLock HandlerType
                                                               Handlers = ByDir.Values.Cast(Of Object)().ToArray()
                                                           End SyncLock
                                                           For Each Handler As Object In Handlers
                                                               Dim Cached As Global.System.Collections.Hashtable = Values.GetValue(Handler)
                                                               SyncLock Cached
                                                                   Try
                                                                       Flush.Invoke(Handler, Nothing)
                                                                       Cached.Clear()
                                                                       Load.Invoke(Handler, Nothing)
                                                                   Catch
                                                                   End Try
                                                               End SyncLock
                                                           Next
                                                       End Sub, Nothing, 200, 200)
        End Sub
    End Module
End Namespace
