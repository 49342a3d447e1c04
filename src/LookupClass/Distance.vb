' Holds one computed distance as a Double, starting at 0, alongside an error message that starts
' as an empty string. Neither property checks or changes what it is given.
Namespace LookupClass

    Public Class Distance
        Private m_ErrMsg As String = ""
        Public Property ErrMsg() As String
            Get
                ErrMsg = m_ErrMsg
            End Get
            Set(ByVal Value As String)
                m_ErrMsg = Value
            End Set
        End Property

        Private m_Distance As Double
        Public Property Distance() As Double
            Get
                Distance = m_Distance
            End Get
            Set(ByVal Value As Double)
                m_Distance = Value
            End Set
        End Property

    End Class
End Namespace
