''' <summary>
''' Join of two data-view tables, as stored in tsUserDataViewReferences.JoinType (0, the default
''' that DataViewReference.bInit sets, is a left join).
''' </summary>
Public Enum wfEnumDataViewJoinTypes
    IFW_DataViewJoinTypes_Left = 0
    IFW_DataViewJoinTypes_Inner = 1
    IFW_DataViewJoinTypes_Right = 2
End Enum

''' <summary>
''' How a clause joins the others (DataClause.lConcatMode: 1 when the clause is marked OR).
''' </summary>
Public Enum wfEnumDataClauseConcatMode
    IFW_DataClauseConcatMode_And = 0
    IFW_DataClauseConcatMode_Or = 1
End Enum
