''' <summary>
''' Names the design constants: design type 1, member type offset 1000, and two ID offsets of 10000.
''' </summary>
Public Class DesignEnum
    Public Enum wfEnumDesignConst
        wfDesignConstDesignType = 1
        wfDesignConstMemberTypePrefix = 1000
        wfDesignConstActionIDPrefix = 10000
        wfDesignConstMemberIDPrefix = 10000
    End Enum

End Class
