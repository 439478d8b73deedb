namespace LandaRia
{
    public partial class MELRADEXException
    {
        /// <summary>
        /// Error numbers AddNew gives an exception by its type when the caller gives none. The file
        /// and path errors carry the Windows system error codes; the others are numbers of their
        /// own above 1000.
        /// </summary>
        public enum ExceptionCodes
        {
            File_Not_Found = 2,
            Path_Not_Found = 3,
            Path_Access = 5,
            Invalid_Data = 13,
            Drive_Not_Found = 15,
            End_of_Stream_Reached = 38,
            StringTooLong = 206,
            Undefined_Exception = 1100,
            Ref_Null_Exception,
            AppDomain_Unloaded_Exception,
            Argument_Exception,
            Argument_Null_Exception,
            Argument_Out_Of_Range_Exception,
            Arithmetic_Exception,
            Array_Type_Mismatch_Exception,
            BadImage_Format_Exception,
            Cannot_Unload_AppDomain_Exception,
            DivideByZero_Exception,
            DLLNotFound_Exception,
            Duplicate_WaitObject_Exception,
            Format_Exception,
            Index_Out_Of_Range_Exception,
            Invalid_Cast_Exception,
            Invalid_Operation_Exception,
            Not_Finite_Number_Exception,
            Object_Disposed_Exception,
            Overflow_Exception,
            DS_Exception = 1150,
            DS_Constraint_Exception,
            DS_DBConcurrency_Exception,
            DS_DeletedRowInaccessible_Exception,
            DS_DuplicateName_Exception,
            DS_Evaluate_Exception,
            DS_InRowChangingEvent_Exception,
            DS_InvalidConstraint_Exception,
            DS_InvalidExpression_Exception,
            DS_MissingPrimaryKey_Exception,
            DS_NoNullAllowed_Exception,
            DS_RowNotInTable_Exception,
            DS_Syntax_Exception,
            DS_SyntaxError_Exception,
            DS_VersionNotFound_Exception
        }
    }
}
