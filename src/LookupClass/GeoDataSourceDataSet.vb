' Wraps one DataSet holding a query's result table together with an error message string. The
' DataSet reference is stored and returned as is and stays Nothing until assigned.
Namespace LookupClass
    Public Class GeoDataSourceDataSet
        Private m_DS_GeoDataSource As DataSet
        Private m_ErrMsg As String = ""
        Public Property DS_GeoDataSource() As DataSet
            Get
                DS_GeoDataSource = m_DS_GeoDataSource
            End Get
            Set(ByVal Value As DataSet)
                m_DS_GeoDataSource = Value
            End Set
        End Property
        Public Property ErrMsg() As String
            Get
                ErrMsg = m_ErrMsg
            End Get
            Set(ByVal Value As String)
                m_ErrMsg = Value
            End Set
        End Property

    End Class
End Namespace
