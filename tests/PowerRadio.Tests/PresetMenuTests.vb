''' <summary>
''' The preset key's menu (CtxPreset_Click) on a started radio, and the rules it rests on.
''' </summary>
Public Class PresetMenuTests
    Const Ini As String = "Preset1=88000 | ONE | 0 | 4097" & vbLf & "Preset2=90000 | TWO | 0 | 4098" & vbLf &
        "Preset3=92000 | THREE | 0 | 0" & vbLf & "Frequency=95000" & vbLf

    ''' <summary>
    ''' Opens the menu of key nr as a tap-and-hold does (CtxPreset_Popup) and gives it.
    ''' </summary>
    Shared Function Popup(ByVal r As Radio, ByVal nr As Integer) As ContextMenu
        Dim c As Control = r.Ctl("p" & nr & "i")
        For Each f As Reflection.FieldInfo In GetType(ContextMenu).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If f.FieldType Is GetType(Control) Then f.SetValue(c.ContextMenu, c)
        Next
        r.Run("CtxPreset_Popup", c.ContextMenu, EventArgs.Empty)
        Return c.ContextMenu
    End Function

    Shared Sub Click(ByVal r As Radio, ByVal nr As Integer, ByVal item As String)
        Dim m As ContextMenu = Popup(r, nr)
        For Each mi As MenuItem In m.MenuItems
            If String.Compare(mi.Text, item, True) = 0 Then mi.PerformClick() : Exit Sub
        Next
        Throw New ArgumentException(item)
    End Sub

    Shared Function Name(ByVal table As Object, ByVal i As Integer) As String
        Dim p As Object = table(i)
        Return If(p Is Nothing, Nothing, p.StationName)
    End Function

    <Fact>
    Public Sub EachItemWorksOnItsKeyAndReachesTheIni()
        Using r As New Radio(Ini)
            Dim table As Object = r.Field("pTable")

            ' Paste and Insert only with something in the clip.
            Dim m As ContextMenu = Popup(r, 0)
            Assert.False(m.MenuItems(7).Enabled Or m.MenuItems(8).Enabled)
            Click(r, 0, "Copy")
            m = Popup(r, 3)
            Assert.True(m.MenuItems(7).Enabled And m.MenuItems(8).Enabled)

            ' A copy can be pasted again and again; the key shows the pasted station.
            Click(r, 3, "Paste")
            Click(r, 4, "Paste")
            Assert.Equal("ONE", Name(table, 3))
            Assert.Equal("ONE", Name(table, 4))
            Assert.Equal("ONE", CType(r.Ctl("p3i"), TControls.TPictureBox).Text2)

            Click(r, 1, "Lock Preset")
            Assert.True(CBool(table.GetLockedState(1)))
            Assert.Equal("unlock preset", Popup(r, 1).MenuItems(3).Text)

            ' A cut empties its key and goes once: the insert moves the keys from there on up.
            Click(r, 2, "Cut")
            Assert.Null(table(2))
            Click(r, 0, "Insert")
            Assert.Equal({"THREE", "ONE", "TWO", Nothing, "ONE", "ONE"}, Enumerable.Range(0, 6).Select(Function(i) Name(table, i)))
            Assert.False(Popup(r, 0).MenuItems(7).Enabled)

            Click(r, 4, "Delete")
            Click(r, 4, "Clear Preset")
            Assert.Null(table(4))
            Assert.Equal("", CType(r.Ctl("p4i"), TControls.TPictureBox).Text2 & "")

            ' Rename opens the text box on the name; Enter keeps the new one.
            Click(r, 1, "Rename")
            Dim box As TextBox = r.Field("_TextBox")
            Assert.True(box.Visible)
            Assert.Equal("ONE", box.Text)
            box.Text = "NEW"
            r.Run("TextBox_KeyPress", box, New KeyPressEventArgs(Chr(13)))
            Assert.Equal("NEW", Name(table, 1))

            ' Store keeps the tuned station: frequency, name, PI and AF list.
            r.SetField("RdsPI", &H1234)
            r.SetField("AFtable", New Integer() {96000, 97000})
            CType(r.Field("PSname"), Control).Text = "TUNED   "
            Click(r, 6, "Store Station")

            ' Power off writes them; a scan's clear keeps the locked one only.
            r.Dispose()
            Dim saved As String() = IO.File.ReadAllLines(Radio.IniFile).Where(Function(l) l.StartsWith("Preset")).ToArray()
            Assert.Equal({"Preset1=92000 | THREE | 0 | 0", "Preset2=88000 | NEW | 0 | 4097", "Preset3=90000 | TWO | 1 | 4098",
                          "Preset7=95000 | TUNED | 0 | 4660 | 96000,97000"}, saved)
            table.ClearAllPresets()
            Assert.Equal({Nothing, Nothing, "TWO"}, Enumerable.Range(0, 3).Select(Function(i) Name(table, i)))

            ' Next and previous of the only preset are none; from no preset (-1) the search ends.
            Assert.Null(table.GetPrevious(2))
            Dim fresh As Object = Activator.CreateInstance(table.GetType())
            fresh(0) = table(2)
            Assert.Null(fresh.GetNext(0))
            fresh.ClearPreset(0)
            Assert.True(Task.Run(Function() fresh.GetNext(-1) Is Nothing AndAlso fresh.GetPrevious(-1) Is Nothing).Wait(3000))
        End Using
    End Sub
End Class
