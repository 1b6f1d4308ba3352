Imports System.Data.Common
Imports System.Data.SqlClient
Imports TORTERIO_SpatialClasses

Namespace XMLStructure

    ''' <summary>
    ''' The proxy the search providers query the log database through.
    ''' </summary>
    Public Class TORTERIODataSource
        ''' <summary>
        ''' The database handle given at construction; RunQuery passes each query and its parameters
        ''' to it unchanged.
        ''' </summary>
        Private ReadOnly pSQLDB As ISHSQLDB

        Public Sub New(ByVal SQLDB As ISHSQLDB)
            pSQLDB = SQLDB
        End Sub

        Public Function GetNewParameter(ByVal Name As String, ByVal Value As Object) As DbParameter
            ' SqlParameter infers its database type from the value, so the text values GetSQLWhere
            ' passes become text parameters.
            Return New SqlParameter(Name, Value)
        End Function

        Public Function RunQuery(ByVal SQL As String, ByVal Parameters As DbParameter()) As DataTable
            Return pSQLDB.RunQueryParam(SQL, Parameters)
        End Function
    End Class

End Namespace
