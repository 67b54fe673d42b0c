Imports System.Reflection

''' <summary>
''' Answers the message boxes a test causes and saves/restores the HKLM keys that the installer and
''' uninstaller tests change.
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

    ''' <summary>
    ''' Reads a key with its values and subkeys. For an absent key it notes only its highest absent
    ''' ancestor, which Restore then deletes.
    ''' </summary>
    Function Save(path As String) As List(Of Object())
        Dim entries As New List(Of Object())
        Using key = Registry.LocalMachine.OpenSubKey(path)
            If key Is Nothing Then
                Dim parent = path.Remove(Math.Max(path.LastIndexOf("\"), 0))
                If parent <> "" AndAlso Registry.LocalMachine.OpenSubKey(parent) Is Nothing Then Return Save(parent)
                entries.Add({path})
                Return entries
            End If
            entries.Add({path, Nothing})
            For Each name In key.GetValueNames : entries.Add({path, name, key.GetValue(name), key.GetValueKind(name)}) : Next
            For Each subName In key.GetSubKeyNames : entries.AddRange(Save(path & "\" & subName)) : Next
        End Using
        Return entries
    End Function

    ''' <summary>Puts back what Save read: deletes the key it began at, then remakes what was there.</summary>
    Sub Restore(entries As List(Of Object()))
        Registry.LocalMachine.DeleteSubKeyTree(entries(0)(0), False)
        For Each entry In entries.Where(Function(e) e.Length > 1)
            Using key = Registry.LocalMachine.CreateSubKey(entry(0))
                If entry(1) IsNot Nothing Then key.SetValue(entry(1), entry(2), entry(3))
            End Using
        Next
    End Sub
End Module
