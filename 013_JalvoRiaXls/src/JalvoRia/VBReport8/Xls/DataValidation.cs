/*
 * Plain data for input rules. The enums carry DV field values, and DataValidation holds one rule
 * with its messages, limits, list data and the cells it covers.
 */
namespace JalvoRia.VBReport8
{
    /// <summary>
    /// 入力規則の種類 ([MS-XLS] DV valType)
    /// </summary>
    public enum DataValidationType
    {
        /// <summary>
        /// The members take the DV valType numbers, so a cast gives the field value directly.
        /// </summary>
        Any = 0,
        Whole = 1,
        Decimal = 2,
        List = 3,
        Date = 4,
        Time = 5,
        TextLength = 6,
    }

    /// <summary>
    /// 入力規則の比較演算子 ([MS-XLS] DV typOperator)
    /// </summary>
    public enum DataValidationOperator
    {
    }

    /// <summary>
    /// 入力規則
    /// </summary>
    public class DataValidation
    {
        public DataValidationType type;
        public DataValidationOperator _operator;
        public int allowBlank;
        public int showInputMessage;
        public int showErrorMessage;
        public string promptTitle;
        public string errorTitle;
        public string prompt;
        public string error;
        public double min;
        public double max;
        public string[] data;
        /// <summary>
        /// cellPositions has no default and is null until a collection is assigned.
        /// </summary>
        public CellPositionCollection cellPositions;
    }
}
