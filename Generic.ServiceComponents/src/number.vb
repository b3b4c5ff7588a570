' Number wraps a Double together with a flag that marks whether it holds a value. The object
' constructor maps Nothing, DBNull and the text "null" to the empty state and passes anything else
' through CDbl. Value throws while the flag is set, and ToString then returns "null", which the
' constructor reads back as empty. Both fields are serialized under the fixed names "Value" and
' "isNothing".
Imports System.Runtime.Serialization

<Serializable()> Public Class Number
    Implements ISerializable

    Private m_bIsNothing As Boolean = True
    Private m_dNumber As Double = 0.0F

    Public Sub New()
        Try
            m_bIsNothing = True
            m_dNumber = 0.0F
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub New(ByVal oValue As Object)
        Try

            If Object.Equals(oValue, Nothing) Then
                m_bIsNothing = True
                m_dNumber = 0.0F
            ElseIf oValue Is DBNull.Value Then
                m_bIsNothing = True
                m_dNumber = 0.0F
            ElseIf CStr(oValue) = "null" Then
                m_bIsNothing = True
                m_dNumber = 0.0F
            Else
                m_bIsNothing = False
                m_dNumber = CDbl(oValue)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub New(ByVal info As SerializationInfo, ByVal _
    context As StreamingContext)
        Try
            ' These keys must match the ones GetObjectData writes.
            m_dNumber = info.GetDouble("Value")
            m_bIsNothing = info.GetBoolean("isNothing")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, _
    ByVal context As StreamingContext) Implements _
    ISerializable.GetObjectData
        Try
            info.AddValue("Value", m_dNumber)
            info.AddValue("isNothing", m_bIsNothing)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public ReadOnly Property Value() As Double
        Get
            If m_bIsNothing Then
                ' Check IsNothing before reading Value.
                Throw New InvalidOperationException( _
                   "Number contains Nothing")
            Else
                Return m_dNumber
            End If
        End Get
    End Property

    Public ReadOnly Property IsNothing() As Boolean
        Get
            Return m_bIsNothing
        End Get
    End Property

    Public Overrides Function ToString() As String
        Try
            If m_bIsNothing Then
                Return "null"
            Else
                Return CStr(m_dNumber)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
