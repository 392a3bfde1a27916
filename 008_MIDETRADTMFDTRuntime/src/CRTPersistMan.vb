Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' Implementation backing the IRTPersist interface for single data
''' </summary>
''' <remarks>The whole DTM implementation is using only one persist interface, therefore the Persist Manager is general 
''' (and not only for the datatypes of the channel)</remarks>
<ComVisible(False)> _
Public Class CRTPersistMan
    Implements IRTPersist

    Public Delegate Sub OnInitNewFinishedEventHandler()
    Public Event OnInitNewFinished As OnInitNewFinishedEventHandler

    Public Delegate Sub OnReadFromPropBagFinishedEventHandler()
    Public Event OnReadFromPropBagFinished As OnReadFromPropBagFinishedEventHandler

    Public Delegate Sub OnBeforeWriteToPropBagEventHandler()
    Public Event OnBeforeWriteToPropBag As OnBeforeWriteToPropBagEventHandler

    Private Const MY_PROPERTY_NAME As String = "DTMRuntime.PersistMan"

    Private m_DtmDataState As CRTDtmDataState
    ' !!!puts all their serializable data into the runtime persist manager property bag
    ' The actual property bag will be providded as a whole to the device persist manager
    Private m_PropertyBag As CRTPropertyBag

    Public Sub InitNew(aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        ' clear all data
        m_PropertyBag.Clear()

        ' tell implementation data is a state
        RaiseEvent OnInitNewFinished()
    End Sub

    Public Sub ReadFromPropBag(aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        m_PropertyBag.Contents = CType(aPropBag.ReadProperty(MY_PROPERTY_NAME), Byte())

        RaiseEvent OnReadFromPropBagFinished()
    End Sub

    Public Sub WriteToPropBag(aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        RaiseEvent OnBeforeWriteToPropBag()

        aPropBag.WriteProperty(MY_PROPERTY_NAME, m_PropertyBag.Contents)
    End Sub


    Public Sub New(aDtmDataState As CRTDtmDataState)
        m_DtmDataState = aDtmDataState
        m_PropertyBag = New CRTPropertyBag()
    End Sub

    Public Sub Clear()
        m_PropertyBag.Clear()
    End Sub

    ''' <summary>
    ''' Read property from the channels or devices property bag
    ''' </summary>
    Public Function ReadProperty(aPropertyName As String, _
                                 Optional aDefaultValue As Object = Nothing) As Object
        ReadProperty = m_PropertyBag.ReadProperty(aPropertyName, aDefaultValue)
    End Function

    ''' <summary>
    ''' Write property to the channels or devices property bag
    ''' </summary>
    Public Sub WriteProperty(aPropertyName As String, _
                             aValue As Object, _
                             Optional aDefaultValue As Object = Nothing, _
                             Optional aMayStayTransient As Boolean = False)
        m_PropertyBag.WriteProperty(aPropertyName, aValue, aDefaultValue)

        If m_PropertyBag.Dirty Then
            ' set minimum persist state
            If Not aMayStayTransient Then m_DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsTransient
            m_PropertyBag.Dirty = False
        End If
    End Sub

End Class
