' Stand-in for the host's drag-and-drop helper ISH.DragDrop.OutlookDataObject: reads the mail
' attachments that Outlook drops, their names from the shell's file group descriptor and each
' file's bytes through the COM data object (FileContents with the file's index).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace ISH.DragDrop

    Public Class OutlookDataObject

        Private ReadOnly m_Data As System.Windows.IDataObject

        Public Sub New(data As System.Windows.IDataObject)
            m_Data = data
        End Sub

        ''' <summary>"FileGroupDescriptor": the file names (ANSI descriptor, 332 bytes a file, the name at 76).</summary>
        Public Function GetData(format As String) As Object
            If format <> "FileGroupDescriptor" Then Return m_Data.GetData(format)
            Using stream = CType(m_Data.GetData(format), MemoryStream)
                Dim bytes = stream.ToArray()
                Dim count = BitConverter.ToInt32(bytes, 0)
                Dim names(count - 1) As String
                For i = 0 To count - 1
                    Dim start = 4 + i * 332 + 76
                    Dim length = Array.IndexOf(bytes, CByte(0), start, 260) - start
                    names(i) = Text.Encoding.Default.GetString(bytes, start, If(length < 0, 260, length))
                Next
                Return names
            End Using
        End Function

        ''' <summary>"FileContents" of the file at index, as a stream in memory.</summary>
        Public Function GetData(format As String, index As Integer) As MemoryStream
            Dim comData = CType(m_Data, ComTypes.IDataObject)
            Dim formatEtc As New FORMATETC With {.cfFormat = CShort(System.Windows.DataFormats.GetDataFormat(format).Id), .dwAspect = DVASPECT.DVASPECT_CONTENT,
                                                 .lindex = index, .tymed = TYMED.TYMED_ISTREAM Or TYMED.TYMED_HGLOBAL}
            Dim medium As STGMEDIUM
            comData.GetData(formatEtc, medium)
            Try
                If medium.tymed = TYMED.TYMED_ISTREAM Then
                    Dim comStream = CType(Marshal.GetObjectForIUnknown(medium.unionmember), IStream)
                    Dim stat As ComTypes.STATSTG
                    comStream.Stat(stat, 0)
                    Dim buffer(CInt(stat.cbSize) - 1) As Byte
                    comStream.Read(buffer, buffer.Length, IntPtr.Zero)
                    Return New MemoryStream(buffer)
                End If
                Dim size = CInt(GlobalSize(medium.unionmember).ToUInt32())
                Dim bytes(size - 1) As Byte
                Marshal.Copy(GlobalLock(medium.unionmember), bytes, 0, size)
                GlobalUnlock(medium.unionmember)
                Return New MemoryStream(bytes)
            Finally
                ReleaseStgMedium(medium)
            End Try
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalLock(handle As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalUnlock(handle As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll")>
        Private Shared Function GlobalSize(handle As IntPtr) As UIntPtr
        End Function

        <DllImport("ole32.dll")>
        Private Shared Sub ReleaseStgMedium(ByRef medium As STGMEDIUM)
        End Sub
    End Class

End Namespace
