''' <summary>
''' Holds one message's bytes, its length and the connection that received it (Nothing when built by
''' SendData).
''' </summary>
Public Class IPMsgType
#Region "Class Variables"

    Private mData() As Byte
    Private mDataLength As Integer
    Private mParent As Object

#End Region
#Region "Properties"
    Public Property Count As Integer
        Get
            Return mDataLength
        End Get
        Set(ByVal value As Integer)
            mDataLength = value
        End Set
    End Property

    Public Property parent As Object
        Get
            Return mParent
        End Get
        Set(value As Object)
            mParent = value
        End Set
    End Property

    Public Property data As Byte()
        Get
            Return mData
        End Get
        Set(ByVal value As Byte())
            ' Copies element by element into the buffer allocated in New. A value longer than the
            ' constructor length throws. A shorter value leaves the remaining bytes as zero.
            For index As Integer = 0 To value.Length - 1
                mData(index) = value(index)
            Next
        End Set
    End Property
#End Region

    Sub New(ByVal lLength As Integer, Optional ByRef parent As Object = Nothing)
        ' Lets create a array of Bytes set to the correct length and the data associated with it will also be set to the correct length
        mDataLength = lLength
        ' The upper bound is lLength - 1, giving exactly lLength bytes. An lLength of 0 gives an
        ' empty array.
        ReDim mData(lLength - 1)
        Me.parent = parent
    End Sub


End Class
