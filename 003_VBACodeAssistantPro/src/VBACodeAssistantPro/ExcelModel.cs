/*
 * Holds one code-library row read by ExcelHelper.LoadModelsFromFile, adding the sheet row number,
 * the normalised code text and the load time to the fields inherited from TableRecordBase, where
 * the node and code attributes the loader sets live.
 */
using System;
using static VBACodeAssistantPro.DBEnum;

namespace VBACodeAssistantPro
{
    /// <summary>
    /// Excel行 的映射 模型
    /// </summary>
    class ExcelModel : TableRecordBase
    {
        // 序号
        private int rowNumber;

        // 代码内容
        private string codeContent;

        // 提交日期
        private DateTime saveDate;

        #region 属性

        /// <summary>
        /// 序号
        /// </summary>
        public int RowNumber
        {
            get { return this.rowNumber; }
            set { rowNumber = value; }
        }

        /// <summary>
        /// 内容
        /// </summary>
        public string CodeContent
        {
            get { return this.codeContent; }
            set { codeContent = value; }
        }

        /// <summary>
        /// 日期
        /// </summary>
        public DateTime SaveDate
        {
            get { return this.saveDate; }
            set { saveDate = value; }
        }
        #endregion
    }
}
