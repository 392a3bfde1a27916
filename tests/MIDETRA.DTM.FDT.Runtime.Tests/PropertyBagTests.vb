Imports System.Runtime.InteropServices

Public Class PropertyBagTests

    <Fact>
    Public Sub InstancesSavedOneAfterAnotherLoadBackFromTheFramesStream()
        Dim oFirst As New CRTPropertyBag
        oFirst.WriteProperty("DTMDeviceInfo.DeviceName", "TROVIS 3730")
        oFirst.WriteProperty("DTMDeviceInfo.LanguageIds", New Integer() {1031, 1033})
        Dim oSecond As New CRTPropertyBag
        oSecond.WriteProperty("Tag", "PT-101")
        Dim oStream As New MemoryComStream
        ' Both bags are written one after the other into the same stream. True clears the bag's
        ' Dirty flag and False leaves it set, as the asserts below show.
        oFirst.SaveToCOMStream(oStream, True)
        oSecond.SaveToCOMStream(oStream, False)
        Assert.False(oFirst.Dirty)
        Assert.True(oSecond.Dirty)

        oStream.Data.Position = 0
        Dim oLoaded As New CRTPropertyBag
        ' A load reads only one bag's data and leaves the stream at its end. The position then
        ' equals oFirst.GetSize, and the next load starts at the second bag.
        oLoaded.LoadFromCOMStream(oStream, False)
        Assert.Equal("TROVIS 3730", oLoaded.ReadProperty("DTMDeviceInfo.DeviceName"))
        Assert.Equal(New Integer() {1031, 1033}, oLoaded.ReadProperty("DTMDeviceInfo.LanguageIds"))
        ' A missing key returns the default given as the second argument.
        Assert.Equal(-1, oLoaded.ReadProperty("DTMDeviceInfo.DeviceDate", -1))
        Assert.Equal(oFirst.GetSize, oStream.Data.Position)
        oLoaded.LoadFromCOMStream(oStream, False)
        Assert.Equal("PT-101", oLoaded.ReadProperty("Tag"))
        ' Loading replaces the whole contents, so the first bag's keys are gone after the second
        ' load.
        Assert.Null(oLoaded.ReadProperty("DTMDeviceInfo.DeviceName"))
    End Sub

    <Fact>
    Public Sub StoredArraysAreCopiesOfTheWrittenOnes()
        Dim oBag As New CRTPropertyBag
        Dim arrIds As Integer() = {1031}
        oBag.WriteProperty("Ids", arrIds)
        ' Changing the caller's array after WriteProperty must not reach the stored value.
        ' Contents carries the data into a second bag, where it is read back.
        arrIds(0) = 0
        Dim oCopy As New CRTPropertyBag
        oCopy.Contents = oBag.Contents
        Assert.Equal(New Integer() {1031}, oCopy.ReadProperty("Ids"))
    End Sub

    <Fact>
    Public Sub LoadingCreatesOnlyTheTypesABagHolds()
        Dim oBag As New CRTPropertyBag
        ' An enum value of the runtime's own type survives the Contents round trip.
        oBag.WriteProperty("DataSetState", CRTDtmDataState.RTDtmDataSetState.dssValidModified)
        Dim oCopy As New CRTPropertyBag
        oCopy.Contents = oBag.Contents
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssValidModified, oCopy.ReadProperty("DataSetState"))

        Dim oStored As New Collections.Hashtable
        oStored("Version") = New Version(1, 2)
        Dim ms As New MemoryStream
        ' A Hashtable holding a Version, serialized directly with BinaryFormatter, is refused by
        ' the Contents setter with a SerializationException.
        Call New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(ms, oStored)
        Assert.Throws(Of System.Runtime.Serialization.SerializationException)(Sub() oCopy.Contents = ms.ToArray())
    End Sub

    ''' <summary>
    ''' The storage stream a frame hands to IPersistStreamInit Load/Save, kept in memory.
    ''' </summary>
    Friend Class MemoryComStream
        Implements UCOMIStream

        ''' <summary>
        ''' The stream's bytes and position live here, and the test rewinds the stream through Data
        ''' between saving and loading.
        ''' </summary>
        Public ReadOnly Data As New MemoryStream

        Public Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements UCOMIStream.Read
            ' Reports through pcbRead how many bytes the memory stream actually delivered, which
            ' may be fewer than cb near the end.
            Marshal.WriteInt32(pcbRead, Data.Read(pv, 0, cb))
        End Sub

        Public Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements UCOMIStream.Write
            Data.Write(pv, 0, cb)
            Marshal.WriteInt32(pcbWritten, cb)
        End Sub

        Public Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements UCOMIStream.Seek
            ' STREAM_SEEK_SET, CUR and END are 0, 1 and 2, the same values as SeekOrigin Begin,
            ' Current and End, so the plain cast maps them. The new position goes back through
            ' plibNewPosition.
            Marshal.WriteInt64(plibNewPosition, Data.Seek(dlibMove, CType(dwOrigin, SeekOrigin)))
        End Sub

        Public Sub Stat(ByRef pstatstg As STATSTG, grfStatFlag As Integer) Implements UCOMIStream.Stat
            ' Only the size is filled in; the other STATSTG fields stay as passed.
            pstatstg.cbSize = Data.Length
        End Sub

        Public Sub SetSize(libNewSize As Long) Implements UCOMIStream.SetSize
            ' Operations these tests never reach throw NotSupportedException, so an unexpected
            ' call fails the test.
            Throw New NotSupportedException
        End Sub

        Public Sub CopyTo(pstm As UCOMIStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements UCOMIStream.CopyTo
            Throw New NotSupportedException
        End Sub

        ''' <summary>
        ''' A memory stream has nothing to flush, so Commit does nothing rather than throwing.
        ''' </summary>
        Public Sub Commit(grfCommitFlags As Integer) Implements UCOMIStream.Commit
        End Sub

        Public Sub Revert() Implements UCOMIStream.Revert
            Throw New NotSupportedException
        End Sub

        Public Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements UCOMIStream.LockRegion
            Throw New NotSupportedException
        End Sub

        Public Sub UnlockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements UCOMIStream.UnlockRegion
            Throw New NotSupportedException
        End Sub

        Public Sub Clone(ByRef ppstm As UCOMIStream) Implements UCOMIStream.Clone
            Throw New NotSupportedException
        End Sub

    End Class

End Class
