/*
 * Short-valued enums used by the report engine. They cover show conditions, field height, position
 * and splitting, data sources, row counts and section types.
 */
namespace dorrador.FrontendSystem.AspReports
{
public enum ShowConditionType : short
{
    SystemCondition = 0,
    QueryCondition = 1,
    CombinationCondition = 2
}

/// <summary>
/// MinHeight sits beside Fix and Dynamic as a separate third choice of height type.
/// </summary>
public enum wfFieldHeightType : short
{
    Fix = 0,
    Dynamic = 1,
    MinHeight = 2
}

public enum wfFieldPositionType : short
{
    Fix = 0,
    Dynamic = 1
}

public enum wfFieldSplittingType : short
{
    None = 0,
    ContentSplit = 1
}

/// <summary>
/// Numbering starts at 1, so 0 matches no data source type.
/// </summary>
public enum wfReportDataSourceTypes : short
{
    UserDataView = 1,
    ReportDataSource = 2,
    SQLDataSource = 3,
    BusinessObject = 4
}

public enum wfReportSectionRowCountType : short
{
    All = 0,
    FixMaxRowCount = 1,
    DynamicRowCount = 2
}

/// <summary>
/// Section types also start at 1. Position heads, positions and position foots follow the page
/// headers and footers in this numbering.
/// </summary>
public enum wfReportSectionTypes : short
{
    FirstPageHeader = 1,
    PageHeader = 2,
    LastPageFooter = 3,
    PageFooter = 4,
    PostionContainer = 5,
    PositionHead = 6,
    Position = 7,
    PositionFoot = 8
}

/// <summary>
/// tdSmartReportShowConditions.CombinationType, ValueType and CompareValueSource. A compare value
/// source of 0 is the compare value itself.
/// </summary>
public enum ConditionCombinationType : short
{
    And = 0,
    Or = 1
}

public enum ConditionValueType : short
{
    DataFields = 0,
    SystemParameters = 1,
    Aggregation = 2
}

/// <summary>
/// No member has the value 0 here.
/// </summary>
public enum ConditionValueSource : short
{
    Field = 1,
    MainSourceField = 2
}
}
