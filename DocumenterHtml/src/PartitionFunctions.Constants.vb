' PartitionFunctions' query key (ObjectSelectorStorage's), selection key, column names and
' error texts.
Partial Public Class PartitionFunctions

    Private Const PARTITION_FUNCTION_GENERAL_QUERY As String = "PartitionFunctions_Documentation"
    Private Const PARTITION_FUNCTION_ID As String = "[Partition Functions]"
    Private Const OBJECT_ID As String = "object_id"
    Private Const FUNCTION_NAME As String = "function_name"
    Private Const TYPE As String = "type"
    Private Const PC_EXT As String = "Partition function parameter type"
    Private Const PROGRAMMABILITY_COLUMNS As String = "The parameter type link could not be built."

End Class
