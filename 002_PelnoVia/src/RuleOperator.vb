' Comparison operators for rules, each with a display text read through DescriptionAttribute.
Imports System.ComponentModel

Public Enum RuleOperator
    <Description("None")> None ' Null
    ''' <summary>
    ''' The descriptions use "==" and "!=", while the trailing comments show the other spellings.
    ''' </summary>
    <Description("==")> Equals ' =
    <Description("!=")> NotEqual ' <>
    <Description("<")> LessThan ' <
    <Description(">")> GreaterThan ' >
    <Description("<=")> LessThanOrEqual ' <=
    <Description(">=")> GreaterThanOrEqual ' >=
    <Description("Contains")> Contains
    <Description("Does not contain")> DoesNotContain
    <Description("Starts with")> StartsWith
    <Description("Ends with")> EndsWith
End Enum
