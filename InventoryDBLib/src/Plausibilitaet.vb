Imports System.Data.SqlClient
Imports System.Net.Mime.MediaTypeNames
Imports combit.ListLabel28.DataProviders.DataTable
Imports Npgsql
Imports NpgsqlTypes
Partial Public Class Plausibilitaet



End Class
