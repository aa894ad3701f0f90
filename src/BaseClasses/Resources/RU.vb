' Declares the three key enums whose member names, not numeric values, become resource names
' through RU.GetResourceName. ValidatePredefinedResources walks every member of each enum. Adding
' a member therefore needs a matching resource entry, or its name shows up in that check's result.
Imports System.Web.HttpContext
Imports System.Resources

Namespace BaseClasses.Resources
#Region "Enums"

    Partial Public NotInheritable Class RU

#Region "Standard Messages"

        ''' <summary>
        ''' Error keys resolve as "Err:" plus the member name. The trailing numbers record each
        ''' member's position, which is its underlying value. Inserting a member in the middle
        ''' shifts every later value, which matters to anything that stores or serializes the
        ''' numbers.
        ''' </summary>
        <Serializable()> _
        Public Enum ErrRes

            InvalidColumnValue  ' 0
            InvalidColumnValueSize  ' 1
            RecordMissingPK ' 2
            RecordMissingFK ' 3
            RecordMissingColumn ' 4
            MissingConnectionString ' 5
            PKColumnsAssignment ' 6
            MustBeNonNegative   ' 7
            MustBePositive  ' 8
            MustBeNumeric   ' 9
            MustBeNumeric_Int		' 10
            MustBeTrue  ' 11
            MustBeFalse ' 12
            TableDoesNotAllowNewRecords ' 13
            TableDoesNotAllowRecordDeletion ' 14
            TableDoesNotAllowRecordUpdate   ' 15
            InvalidValueForFormattedFvc ' 16
            InvalidEnumValueString  ' 17
            DbConstraintViolated    ' 18
            DbConstraintViolated_Custom ' 19
            DbConstraintViolated_PK ' 20
            DbConstraintViolated_PKInUse    ' 21
            DbConstraintViolated_FK ' 22
            DbConstraintViolated_Unique ' 23
            DbConstraintViolated_Null   ' 24
            DbConcurrency   ' 25
            DbConcurrency_Table ' 26
            DbConcurrency_RecordDeleted ' 27
            DbConcurrency_RecordDeleted_Table   ' 28
            InvalidDbOperation_ImplicitConversion   ' 29
            InvalidDbOperation_ImplicitTruncation   ' 30
            InvalidRecordId ' 31
            UiConcurrency   ' 32
            UiConcurrency_RecordDeleted ' 33
            UiUpdate_InvalidRecordData  ' 34
            UiUpdate_ContainerFK    ' 35
            InvalidRecordFK_WrongTable  ' 36
            InvalidFKValue  ' 37
            InvalidRecordExpression ' 38
            DeleteRecord    ' 39
            GetRecord   ' 40
            GetNonUniqueRecord  ' 41
            ExportRecords   ' 42
            GetRecords  ' 43
            CreateRecord    ' 44
            UpdateRecord    ' 45
            UpdateFailed    ' 46
            GetColumnValues ' 47
            GetStatistics   ' 48
            DeleteRecords   ' 49
            DeleteFailed    ' 50
            AccessData  ' 51
            ButtonError ' 52
            ValidNonDecimal ' 53
            ValidDate   ' 54
            ValidMonetary   ' 55
            ValidEmailAddress   ' 56
            ValidCreditCard ' 57
            ValidCreditCardDate ' 58
            ValidUrl    ' 59
            ValidZipCode  ' 60
            ValidPercentage ' 61
            ValidMinLength  ' 62
            ValidFileName   '63

        End Enum

        ''' <summary>
        ''' Standard message keys are the bare member names with no prefix, e.g.
        ''' ContactDbAdministrator.
        ''' </summary>
        <Serializable()> _
        Public Enum StdMsg

            ListItemNoSelectionText
            ListItemNoSelectionText_RadioButtonList
            CategoryFilterInitialText
            CategoryFilterValueOther
            FieldValueFilterNoSelectionText
            MaskedPasswordText
            ContactDbAdministrator
            ValidationSummaryHeaderText
            ContactSystemAdministrator

        End Enum

        ''' <summary>
        ''' Warning keys resolve as "Warn:" plus the member name; MissingUrlParam and its _Int and
        ''' _Num variants have helpers in RU that supply a ParamName value.
        ''' </summary>
        <Serializable()> _
        Public Enum WrnRes
            NoRecordSelected
            MissingUrlParam
            MissingUrlParam_Int
            MissingUrlParam_Num
        End Enum

#End Region

    End Class

#End Region

End Namespace
