Imports TORRANOR.Framework.Core

Namespace Core

    ''' <summary>
    ''' Parsing, cutting and incrementing HID keys, whose parts are split by hyphens.
    ''' </summary>
    Public Class HIDTests

        <Fact>
        Public Sub LevelParentAndPartFollowTheDelimiters()
            Dim h As New HID("A-B-C")
            ' Level counts the delimiters: A-B-C has two, a one-part key has none, and the empty
            ' key gives -1.
            Assert.Equal(2, h.Level)
            Assert.Equal("A-B", h.Parent.Value)
            ' Parent(0) walks up to the level-0 ancestor, while Parent without an argument goes
            ' one level up.
            Assert.Equal("A", h.Parent(0).Value)
            Assert.Equal("C", h.Part)
            Assert.Equal(-1, New HID("").Level)
            ' A one-part key has no parent and yields Nothing.
            Assert.Null(New HID("A").Parent)
        End Sub

        <Fact>
        Public Sub TemplatePrefixMarksATemplate()
            Assert.True(New HID(HID.TemplatePrefix & "A-B").IsTemplate)
            Assert.False(New HID("A-B").IsTemplate)
        End Sub

        <Fact>
        Public Sub PartsAndRangesAreCutFromTheKey()
            Assert.Equal("A-B", HID.GetHIDParent("A-B-C", 1))
            ' Asking for level 5 of a three-part key returns an empty string instead of throwing.
            Assert.Equal("", HID.GetHIDParent("A-B-C", 5))
            Assert.Equal("B-C", HID.GetHIDPart("A-B-C-D", 1, 2))
            Assert.Equal("A-B-C", HID.Combine("A", "B", "C").Value)
            ' Combine needs at least two parts.
            Assert.Throws(Of ArgumentException)(Function() HID.Combine("A"))
        End Sub

        <Fact>
        Public Sub IncrementKeepsTheWidthOfTheNumber()
            Assert.Equal("A-010", New HID("A-009").Increment().Value)
            ' A trailing number keeps its width and wraps, so 99 becomes 00. With a letter prefix,
            ' R99 becomes R100 instead, and a part without digits comes back unchanged.
            Assert.Equal("A-00", New HID("A-99").Increment().Value)
            Assert.Equal("A-R10", New HID("A-R09").Increment().Value)
            Assert.Equal("A-R100", New HID("A-R99").Increment().Value)
            Assert.Equal("A-X", New HID("A-X").Increment().Value)
        End Sub

    End Class

End Namespace
