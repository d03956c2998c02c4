Imports System.Runtime.InteropServices
Imports LibVLCSharp.Shared

''' <summary>Pitch shift for key changes; scaletempo_pitch keeps the tempo steady.
'''
''' The filter and the pitch-shift value are set through libvlccore on the player's
''' native object and then pushed into the objects below it, the audio outputs among
''' them, which hold their own copy of the audio-filter variable.</summary>
Friend Module VlcPitch
    ' VLC variable type codes: VLC_VAR_STRING and VLC_VAR_FLOAT.
    Private Const VarString As Integer = 64
    Private Const VarFloat As Integer = 80

    ''' <summary>The engine's vlc_value_t union: a string pointer or a float in the same
    ''' place.</summary>
    <StructLayout(LayoutKind.Explicit, Size:=16)>
    Private Structure VlcValue
        ''' <summary>
        ''' Both fields share offset 0, and Size 16 passes the full union width by value whichever
        ''' field is set.
        ''' </summary>
        <FieldOffset(0)> Public Text As IntPtr
        <FieldOffset(0)> Public Number As Single
    End Structure

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function var_Create(ByVal obj As IntPtr, ByVal name As IntPtr, ByVal varType As Integer) As Integer
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function var_SetChecked(ByVal obj As IntPtr, ByVal name As IntPtr, ByVal expectedType As Integer, ByVal value As VlcValue) As Integer
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function var_GetChecked(ByVal obj As IntPtr, ByVal name As IntPtr, ByVal expectedType As Integer, ByRef value As VlcValue) As Integer
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function var_Type(ByVal obj As IntPtr, ByVal name As IntPtr) As Integer
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Sub var_Destroy(ByVal obj As IntPtr, ByVal name As IntPtr)
    End Sub

    ' The child list: the count sits at offset 4, the values start at offset 8 and take
    ' 8 bytes each.
    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function vlc_list_children(ByVal obj As IntPtr) As IntPtr
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Function vlc_object_get_name(ByVal obj As IntPtr) As IntPtr
    End Function

    <DllImport("libvlccore.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Sub vlc_list_release(ByVal list As IntPtr)
    End Sub

    ' Releases the object names and the strings the engine allocates.
    <DllImport("msvcrt.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Sub free(ByVal block As IntPtr)
    End Sub

    ''' <summary>Set the track pitch shift in semitones, clamped to one octave either way.
    ''' Returns False when the player has no native object or the filter could not be
    ''' set.</summary>
    Public Function Apply(ByVal player As MediaPlayer, ByVal semitones As Integer) As Boolean
        If player Is Nothing Then Return False
        Dim obj As IntPtr = NativeOf(player)
        If obj = IntPtr.Zero Then Return False

        ' Clamped to one octave each way: 15 becomes 12 and -20 becomes -12.
        Dim shift As Integer = Math.Max(-12, Math.Min(12, semitones))
        ' A shift of zero clears the filter with a null string instead of applying a zero pitch.
        Dim wanted As String = If(shift = 0, Nothing, "scaletempo_pitch")

        ' If the player's filter cannot be set, nothing else is changed and False is returned.
        If Not SetText(obj, "audio-filter", wanted) Then Return False

        SetPitch(obj, shift)
        ' Children are updated after the player, so re-created inheriting variables pick up the
        ' value just set.
        PushToOutputs(obj, shift, 0)
        Return True
    End Function

    ''' <summary>Audio outputs hold their own filter variable instead of reading the
    ''' player's, so push the value into every child object up to three levels down.</summary>
    Private Sub PushToOutputs(ByVal obj As IntPtr, ByVal semitones As Integer, ByVal depth As Integer)
        ' Calls run for depth 0 to 3, so children up to four levels below the player are reached.
        If depth > 3 Then Return
        Dim children = vlc_list_children(obj)
        If children = IntPtr.Zero Then Return
        Try
            Dim count As Integer = Marshal.ReadInt32(children, 4)
            Dim data As IntPtr = Marshal.ReadIntPtr(children, 8)
            For i As Integer = 0 To count - 1
                ' Entry i sits at data + i * 8; for example, the third child is read at offset
                ' 16.
                Dim child As IntPtr = Marshal.ReadIntPtr(data, i * 8)
                InheritFilter(child, semitones)
                PushToOutputs(child, semitones, depth + 1)
            Next
        Finally
            ' Released in Finally even if a read throws, so child pointers are never kept past
            ' this loop.
            vlc_list_release(children)
        End Try
    End Sub

    ' Where an object has its own audio-filter variable, drop it and create it again with
    ' inheritance, so it takes the player's value; then set the pitch on it.
    Private Sub InheritFilter(ByVal obj As IntPtr, ByVal semitones As Integer)
        Dim name As IntPtr = Marshal.StringToHGlobalAnsi("audio-filter")
        Try
            ' A type of 0 means the object has no such variable; such objects are left untouched,
            ' pitch included, because the return skips SetPitch.
            If var_Type(obj, name) = 0 Then Return
            var_Destroy(obj, name)
            ' VLC_VAR_STRING (64) Or VLC_VAR_DOINHERIT (32768)
            var_Create(obj, name, 32832)
        Finally
            Marshal.FreeHGlobal(name)
        End Try
        SetPitch(obj, semitones)
    End Sub

    Private Sub SetPitch(ByVal obj As IntPtr, ByVal semitones As Integer)
        Dim name As IntPtr = Marshal.StringToHGlobalAnsi("pitch-shift")
        Dim value As New VlcValue()
        Try
            var_Create(obj, name, VarFloat)
            ' The whole semitone count goes in as a float: -3 becomes -3.0.
            value.Number = semitones
            var_SetChecked(obj, name, VarFloat, value)
        Finally
            Marshal.FreeHGlobal(name)
        End Try
    End Sub

    Private Function SetText(ByVal obj As IntPtr, ByVal name As String, ByVal text As String) As Boolean
        Dim namePtr As IntPtr = Marshal.StringToHGlobalAnsi(name)
        ' Nothing is passed as a zero pointer rather than as an empty string.
        Dim textPtr As IntPtr = If(text Is Nothing, IntPtr.Zero, Marshal.StringToHGlobalAnsi(text))
        Dim value As New VlcValue()
        Try
            value.Text = textPtr
            ' Any non-zero return code counts as failure.
            Return var_SetChecked(obj, namePtr, VarString, value) = 0
        Finally
            Marshal.FreeHGlobal(namePtr)
            If textPtr <> IntPtr.Zero Then Marshal.FreeHGlobal(textPtr)
        End Try
    End Function

    ''' <summary>A dump of the native object tree below the player, each object's children
    ''' in braces.</summary>
    Public Function DescribeTree(ByVal player As MediaPlayer) As String
        If player Is Nothing Then Return ""
        Dim obj As IntPtr = NativeOf(player)
        ' "no-player" tells a missing native object apart from a null player, which gives an empty
        ' string.
        If obj = IntPtr.Zero Then Return "no-player"
        Return Walk(obj, 0)
    End Function

    Private Function Walk(ByVal obj As IntPtr, ByVal depth As Integer) As String
        If depth > 3 Then Return ""
        Dim children = vlc_list_children(obj)
        If children = IntPtr.Zero Then Return ""
        Try
            Dim count As Integer = Marshal.ReadInt32(children, 4)
            Dim data As IntPtr = Marshal.ReadIntPtr(children, 8)
            Dim parts As New List(Of String)()
            For i As Integer = 0 To count - 1
                Dim child As IntPtr = Marshal.ReadIntPtr(data, i * 8)
                Dim namePtr = vlc_object_get_name(child)
                ' Objects without a name show as "?"; the name is copied to a managed string
                ' before it is freed.
                Dim cName As String = If(namePtr = IntPtr.Zero, "?",
                                         Marshal.PtrToStringAnsi(namePtr))
                If namePtr <> IntPtr.Zero Then free(namePtr)
                Dim inner As String = Walk(child, depth + 1)
                ' Builds the form name{child,child}, for example "a{b,c},d" for a with children b
                ' and c, then d.
                parts.Add(cName & If(inner = "", "", "{" & inner & "}"))
            Next
            Return String.Join(",", parts)
        Finally
            vlc_list_release(children)
        End Try
    End Function

    ''' <summary>Read audio-filter from the first child of the player that has the
    ''' variable, falling back to the player itself, and report which one answered.</summary>
    Public Function ReadAudioFilter(ByVal player As MediaPlayer) As String
        If player Is Nothing Then Return ""
        Dim playerPtr As IntPtr = NativeOf(player)
        If playerPtr = IntPtr.Zero Then Return ""
        Dim outputs As IntPtr = vlc_list_children(playerPtr)
        Dim obj As IntPtr = playerPtr
        Dim source As String = "player:"
        If outputs <> IntPtr.Zero Then
            Try
                Dim count As Integer = Marshal.ReadInt32(outputs, 4)
                Dim data As IntPtr = Marshal.ReadIntPtr(outputs, 8)
                Dim aoutName As IntPtr = Marshal.StringToHGlobalAnsi("audio-filter")
                Try
                    For i As Integer = 0 To count - 1
                        Dim child As IntPtr = Marshal.ReadIntPtr(data, i * 8)
                        ' Only the player's direct children are checked, and the first with its
                        ' own audio-filter wins.
                        If var_Type(child, aoutName) = 0 Then Continue For
                        obj = child
                        source = "aout:"
                        Exit For
                    Next
                Finally
                    Marshal.FreeHGlobal(aoutName)
                End Try
            Finally
                vlc_list_release(outputs)
            End Try
        End If

        ' The prefix names which object answered, for example "aout:scaletempo_pitch".
        Return source & ReadText(obj, "audio-filter")
    End Function

    Private Function ReadText(ByVal obj As IntPtr, ByVal name As String) As String
        Dim namePtr As IntPtr = Marshal.StringToHGlobalAnsi(name)
        Dim value As New VlcValue()
        Try
            ' A failed read and an unset string both give an empty string.
            If var_GetChecked(obj, namePtr, VarString, value) <> 0 OrElse value.Text = IntPtr.Zero Then Return ""
            ' The engine hands back its own copy of the string, which is freed once read.
            Dim text As String = Marshal.PtrToStringAnsi(value.Text)
            free(value.Text)
            Return text
        Finally
            Marshal.FreeHGlobal(namePtr)
        End Try
    End Function

    ' LibVLCSharp keeps the native pointer in a NativeReference property; find it by
    ' reflection up the type hierarchy.
    Private Function NativeOf(ByVal player As MediaPlayer) As IntPtr
        Dim t As Type = player.GetType()
        While t IsNot Nothing
            ' DeclaredOnly plus the BaseType loop finds a non-public property declared on any base
            ' class, which a single GetProperty call on the derived type would miss.
            Dim prop = t.GetProperty("NativeReference", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.DeclaredOnly)
            If prop IsNot Nothing Then
                Dim nat = prop.GetValue(player, Nothing)
                ' A value that is not an IntPtr does not end the search; it goes on with the base
                ' type.
                If TypeOf nat Is IntPtr Then Return DirectCast(nat, IntPtr)
            End If
            t = t.BaseType
        End While
        ' Callers treat zero as "no native object".
        Return IntPtr.Zero
    End Function
End Module
