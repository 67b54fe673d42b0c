Imports System.Reflection

''' <summary>
''' Answers the message boxes a test causes and saves/restores the HKLM keys the installer tests change.
''' </summary>
Module TestHelpers
    ''' <summary>
    ''' Runs action while a timer closes each message box it shows (Mono shows them as MessageBoxForm);
    ''' returns their texts.
    ''' </summary>
    Function Answer(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using poll As New Timer With {.Interval = 50}
            AddHandler poll.Tick, Sub()
                                      For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToArray
                                          texts.Add(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                          box.Close()
                                      Next
                                  End Sub
            poll.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>Reads a key with its values and subkeys; an absent key gives an empty list.</summary>
    Function Save(path As String) As List(Of Object())
        Dim entries As New List(Of Object())
        Using key = Registry.LocalMachine.OpenSubKey(path)
            If key Is Nothing Then Return entries
            entries.Add({path, Nothing})
            For Each name In key.GetValueNames : entries.Add({path, name, key.GetValue(name), key.GetValueKind(name)}) : Next
            For Each subName In key.GetSubKeyNames : entries.AddRange(Save(path & "\" & subName)) : Next
        End Using
        Return entries
    End Function

    ''' <summary>Puts back a key as Save read it.</summary>
    Sub Restore(path As String, entries As List(Of Object()))
        Registry.LocalMachine.DeleteSubKeyTree(path, False)
        For Each entry In entries
            Using key = Registry.LocalMachine.CreateSubKey(entry(0))
                If entry(1) IsNot Nothing Then key.SetValue(entry(1), entry(2), entry(3))
            End Using
        Next
    End Sub
End Module
