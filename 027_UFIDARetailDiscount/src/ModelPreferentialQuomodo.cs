/*
 * Holds one promotion rule loaded from a DataRow and answers the eligibility questions asked
 * before a discount is applied. Initialize must run first; until then every field keeps its
 * initializer default, so the weekday list is empty and IsQuomodoUser returns false. The weekday
 * and VIP-status check, the birthday window check and the card-class check each read only stored
 * settings and their arguments. The must-include check filters the basket, tags the matching rows
 * and records its outcome for PassMustIncludeCheck. Condition and TypeCode turn the stored
 * condition code into the tokens DiscounMoney switches on, and QuomodoMode turns the mode code
 * into the character IsQuomodoUser compares.
 */
using System;
using UFIDA.Retail.Common;
using UFIDA.Retail.Business.Common;
using UFIDA.Retail.Business.Common.Actions;

namespace UFIDA.Retail.Discount
{
    #region ModelPreferentialQuomodo
    ///<summary>
    ///优惠促销方式模型
    ///</summary>
    public class ModelPreferentialQuomodo
    {
        #region 变量
        /// <summary>
        /// 是否满足生日条件
        /// </summary>
        private bool isBirthdayOK = false;

        /// <summary>
        /// 进行折扣价的星期
        /// </summary>
        DayOfWeek birthdayOfWeek;

        /// <summary>
        /// 年
        /// </summary>
        private int fintBirthdayYear = 0;

        /// <summary>
        /// 月
        /// </summary>
        private int fintBirthdayMonth = 0;

        /// <summary>
        /// 日
        /// </summary>
        private int fintBirthdayDay = 0;

        /// <summary>
        /// 优惠促销方式ID
        /// </summary>
        private string fchrPreferentialQuomodoID = "";

        /// <summary>
        /// 满足条件
        /// </summary>
        private string fchrCondition = "";

        /// <summary>
        /// 必含商品区域ＳＱＬ
        /// </summary>
        private string fchrContItemRangeSQL = "";

        /// <summary>
        /// 享受商品区域ＳＱＬ
        /// </summary>
        private string fchrItemAreaSQL = "";

        /// <summary>
        /// 享受模式
        /// </summary>
        private int ftinPromotionUnitMode = 0; //无

        /// <summary>
        /// 优惠促销方式名称
        /// </summary>
        private string  schrQuomodoName = "";

        /// <summary>
        /// 是否按数量分配
        /// </summary>
        private bool fbitIsQuantityAssign = false;

        /// <summary>
        /// 促销策略ID
        /// </summary>
        private string fchrSalesPromotionID = "";

        /// <summary>
        /// 促销策划ID
        /// </summary>
        private string fchrBluePrintID = "";

        /// <summary>
        /// 商品区域的文字表示
        /// </summary>
        private string fchrItemRangeSQLText = "";

        /// <summary>
        /// 促销策划名称
        /// </summary>
        private string fchrBluePrintName = "";

        /// <summary>
        /// 销售策略名称
        /// </summary>
        private string fchrSalesPromotionName = "";

        /// <summary>
        /// 销售策略编码
        /// </summary>
        private string fchrSalesPromotionTitle = "";

        /// <summary>
        /// 星期控制
        /// </summary>
        private string fchrWeekDays = "";

        /// <summary>
        /// 是否只适合VIP
        /// 0：大卖场
        /// 1：限会员专属
        /// 2：排除会员专属
        /// </summary>
        private int fbitOnlyVip = -1;

        /// <summary>
        /// 会员卡类型ID
        /// </summary>
        private string strVipCardClassID = "";

        /// <summary>
        /// 计算方式
        /// 1.返券
        /// 2.折扣
        /// </summary>
        private int fintComptMethod = 1;

        /// <summary>
        /// 会员生日判断方式(0：当天，1：本月，2：本周，3：年月，4：年月日)
        /// </summary>
        private int iVIPBirthMode = 0;
        #endregion

        #region 属性
        /// <summary>
        /// 计算方式
        /// </summary>
        public int ComptMethod
        {
            // Defaults to 1 and is overwritten by Initialize only when the row has a
            // fintComptMethod column. Nothing else in this class reads it.
            get
            {
                return fintComptMethod;
            }
            set
            {
                fintComptMethod = value;
            }
        }

        /// <summary>
        /// 是否满足生日条件
        /// </summary>
        public bool IsBirthdayOK
        {
            // Nothing in this class sets or reads this flag other than this property, so it holds
            // whatever a caller last assigned, or false until then.
            get
            {
                return isBirthdayOK;
            }
            set
            {
                isBirthdayOK = value;
            }
        }

        /// <summary>
        /// 进行折扣价的星期
        /// </summary>
        public DayOfWeek BirthdayOfWeek
        {
            // Until assigned, the backing field holds the DayOfWeek zero value, Sunday.
            get
            {
                return birthdayOfWeek;
            }
            set
            {
                birthdayOfWeek = value;
            }
        }

        /// <summary>
        /// 年
        /// </summary>
        public int BirthdayYear
        {
            // BirthdayYear, BirthdayMonth and BirthdayDay start at 0. CheckVIPBirth does not read
            // them; it takes the year, month and day as arguments instead.
            get
            {
                return fintBirthdayYear;
            }
            set
            {
                fintBirthdayYear = value;
            }
        }

        /// <summary>
        /// 月
        /// </summary>
        public int BirthdayMonth
        {
            get
            {
                return fintBirthdayMonth;
            }
            set
            {
                fintBirthdayMonth = value;
            }
        }

        /// <summary>
        /// 日
        /// </summary>
        public int BirthdayDay
        {
            get
            {
                return fintBirthdayDay;
            }
            set
            {
                fintBirthdayDay = value;
            }
        }
        #endregion

        #region 构造函数
        /// <summary>
        /// Construction leaves every field at its initializer default. Initialize must be called
        /// with a row before the checks reflect a real rule.
        /// </summary>
        public ModelPreferentialQuomodo()
        {
        }
        #endregion
        /// <summary>
        /// 初始化
        /// </summary>
        public void Initialize(System.Data.DataRow objRow)
        {
            // A null row is ignored, so all defaults stay in place. The nine columns read without
            // a Columns.Contains guard must exist in the row's table, because the DataRow indexer
            // throws for an unknown column name. The guarded columns that follow are optional and
            // keep their defaults when absent.
            if (objRow != null)
            {
                //优惠类型ID
                fchrPreferentialQuomodoID = objRow["fchrPPDetailID"].ToString();

                //优惠分配模式
                int intAssignMode = Tools.GetIntColumnValue(objRow["fintAssignMode"]);
                // Only an assign mode of exactly 1 turns quantity assignment off; any other value,
                // such as 0 or 2, turns it on.
                if (intAssignMode == 1)
                {
                    fbitIsQuantityAssign = false;
                }
                else
                {
                    fbitIsQuantityAssign = true;
                }

                //适用的星期
                fchrWeekDays = objRow["fchrWeekDays"].ToString();
                //是否专属VIP
                fbitOnlyVip = Tools.GetIntColumnValue(objRow["fbitOnlyVip"]);
                //满足条件
                fchrCondition = objRow["ftinPromotionUnitCondition"].ToString();
                //享受模式
                ftinPromotionUnitMode = Tools.GetIntColumnValue(objRow["ftinPromotionUnitMode"]);
                //享受商品区域

                fchrItemAreaSQL = FormulaResolver.GetFormulaResolvedBy(objRow["fchrItemRangeSQL"].ToString(), FormulaType.Filter);
                //优惠类型名称
                schrQuomodoName = objRow["fchrPromotionUnitName"].ToString();
                //促销策略
                this.SalesPromotionID = objRow["fchrPromotionPloyID"].ToString();

                //添加促销策划
                if (objRow.Table.Columns.Contains("fchrPromotionUnitGroupID"))
                {
                    // BluePrintID, SalesPromotionName and SalesPromotionTitle are set only when
                    // their columns exist; otherwise they stay empty strings.
                    this.BluePrintID = objRow["fchrPromotionUnitGroupID"].ToString();
                }
                if (objRow.Table.Columns.Contains("fchrPromotionPloyName"))
                {
                    this.SalesPromotionName = objRow["fchrPromotionPloyName"].ToString();
                }
                if (objRow.Table.Columns.Contains("fchrPromotionPloyTitle"))
                {
                    this.SalesPromotionTitle = objRow["fchrPromotionPloyTitle"].ToString();
                }
                // 必含商品区域
                if (objRow.Table.Columns.Contains("fchrContItemRangeSQL"))
                {
                    // The must-include range goes through the same Filter formula resolution as
                    // the item area, and MoneyCheckMustIncludeItems resolves it again before use.
                    ContItemRangeSQL = FormulaResolver.GetFormulaResolvedBy(objRow["fchrContItemRangeSQL"].ToString(), FormulaType.Filter);
                }
                // 会员卡类型
                if (objRow.Table.Columns.Contains("fchrVipCardClassIDs"))
                {
                    strVipCardClassID = objRow["fchrVipCardClassIDs"].ToString();
                }

                //会员生日判断方式
                if (objRow.Table.Columns.Contains("fintvipbirth"))
                {
                    // When the fintvipbirth column is missing, the mode stays 0, which makes
                    // CheckVIPBirth accept any date.
                    iVIPBirthMode = Tools.GetIntColumnValue(objRow["fintvipbirth"]);
                }

                if (objRow.Table.Columns.Contains("fintComptMethod"))
                {
                    fintComptMethod = Tools.GetIntColumnValue(objRow["fintComptMethod"]);
                }

                // This step must come last because it needs both the rule ID and the already
                // resolved item area. When the static SelectPromotionPloy.ignoreItemRange map has
                // an entry for this rule ID, that text is joined with ' AND ' onto the item area
                // filter without formula resolution. For example, area X and entry Y become 'X AND
                // Y'.
                if (SelectPromotionPloy.ignoreItemRange != null && SelectPromotionPloy.ignoreItemRange.Count > 0 && SelectPromotionPloy.ignoreItemRange.ContainsKey(fchrPreferentialQuomodoID))
                {
                    fchrItemAreaSQL = fchrItemAreaSQL + " AND " + SelectPromotionPloy.ignoreItemRange[fchrPreferentialQuomodoID];
                }

            }
        }

        /// <summary>
        /// 是否按数量分配
        /// </summary>
        public bool IsQuantityAssign
        {
            // Read-only; only Initialize sets the backing field.
            get
            {
                return fbitIsQuantityAssign;
            }
        }

        /// <summary>
        /// 是否限会员
        /// 满足优惠条件
        /// </summary>
        /// <param name="billDate"></param>
        /// <param name="isExecVip"></param>
        /// <returns></returns>
        public bool IsQuomodoUser(DateTime billDate, bool isExecVip)
        {
            // DayOfWeek.ToString gives the enum member name, which does not depend on culture, so
            // the English case labels below match.
            string strDayOfWeek = billDate.DayOfWeek.ToString();
            bool flag = false;
            // The weekday list is searched for a digit, with Monday as 1 through Sunday as 7.
            // Contains is a substring search, so a list of '135' allows Monday, Wednesday and
            // Friday, and an empty list allows no day.
            switch (strDayOfWeek)
            {
                case "Monday":
                    if (fchrWeekDays.Contains("1"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Tuesday":
                    if (fchrWeekDays.Contains("2"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Wednesday":
                    if (fchrWeekDays.Contains("3"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Thursday":
                    if (fchrWeekDays.Contains("4"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Friday":
                    if (fchrWeekDays.Contains("5"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Saturday":
                    if (fchrWeekDays.Contains("6"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;
                case "Sunday":
                    if (fchrWeekDays.Contains("7"))
                    {
                        flag = true;
                    }
                    else
                    {
                        flag = false;
                    }
                    break;

            }
            // A weekday that is not allowed ends the check before any VIP rule is considered.
            if (flag == false)
            {
                return flag;
            }
            // The VIP restriction applies only when the mode is '价' (code 1); in every other mode
            // the weekday result alone is returned.
            if (QuomodoMode == "价")
            {
                // Value 0 admits everyone, 1 admits only when isExecVip is true, and 2 admits only
                // when it is false. Any other value, including the -1 default left when Initialize
                // never ran, rejects.
                switch (fbitOnlyVip)
                {
                    case 0://大卖场
                        flag = true;
                        break;
                    case 1://限会员专属
                        if (!isExecVip)
                        {
                            flag = false;
                        }
                        break;
                    case 2://排除会员专属
                        if (isExecVip)
                        {
                            flag = false;
                        }
                        break;
                    default:
                        flag = false;
                        break;
                }
            }
            return flag;
        }

        /// <summary>
        /// 验证会员生日
        /// </summary>
        /// <param name="billDate"></param>
        /// <param name="year"></param>
        /// <param name="month"></param>
        /// <param name="day"></param>
        /// <returns></returns>
        public bool CheckVIPBirth(DateTime billDate, int year, int month, int day)
        {
            // Mode 0 accepts without looking at the date, even when month is 0.
            bool isOK = false;
            if (this.iVIPBirthMode == 0)    //当天
            {
                return true;
            }
            // For every other mode, a birth month of 0 fails.
            if (month == 0)
            {
                return false;
            }
            // Each case builds a DateTime in the bill's year to check and read the birthday. An
            // impossible date, such as month 2 day 29 in a non-leap bill year, or day 0 in modes 2
            // and 3, throws and is caught below, giving false.
            try
            {
                switch (this.iVIPBirthMode)
                {
                    case 1:    //本月
                        // Day 0 is replaced by 1 because only the month is compared here, so a
                        // birthday with an unknown day still passes in its month.
                        if (day == 0)
                        {
                            day = 1;
                        }
                        System.DateTime dateBirth_Month = new DateTime(billDate.Year, month, day);
                        if (billDate.Month == dateBirth_Month.Month)
                        {
                            isOK = true;
                        }
                        break;
                    case 2:    //本周
                        System.DateTime dateBirth_Week = new DateTime(billDate.Year, month, day);
                        // The week start is found by stepping back from the bill date by the
                        // position of its weekday in BusinessHelper.ChineseWeek. The seven days
                        // from there are compared with the birthday as 'MMdd' text, so the year is
                        // ignored and a week that spans New Year still matches a birthday in
                        // either month.
                        int intweekDay1 = BusinessHelper.ChineseWeek.IndexOf(billDate.DayOfWeek);
                        System.DateTime dtStart = billDate.AddDays(-intweekDay1);
                        for (int i = 0; i < 7; i++)
                        {
                            if (dtStart.AddDays(i).ToString("MMdd") == dateBirth_Week.ToString("MMdd"))
                            {
                                isOK = true;
                                break;
                            }
                        }
                        break;
                    case 3:    //月日
                        // Month and day must both equal the bill date's, so month 5 day 20 passes
                        // only on the 20th of May.
                        System.DateTime dateBirth_Year = new DateTime(billDate.Year, month, day);
                        if (billDate.Month == dateBirth_Year.Month && billDate.Day == dateBirth_Year.Day)
                        {
                            isOK = true;
                        }
                        break;
                    // Any other mode, such as 4, accepts.
                    default:
                        isOK = true;
                        break;
                }
            }
            catch (Exception)
            {
                isOK = false;
            }
            return isOK;
        }

        /// <summary>
        /// Holds the enum's zero value until MoneyCheckMustIncludeItems runs with a non-empty
        /// must-include range; an empty range leaves it unchanged.
        /// </summary>
        private MustIncludeCheckResult passMustIncludeCheck;

        /// <summary>
        /// 购物篮是否满足必含商品。
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="refreshProPloyID">商品与默认促销策略之间的关系</param>
        /// <returns></returns>
        public bool MoneyCheckMustIncludeItems(ref ItemData itemData, bool refreshProPloyID)
        {
            // With no must-include range, the basket passes and neither the rows nor
            // passMustIncludeCheck are touched.
            bool isInclude=true;
            if (!string.IsNullOrEmpty(this.ContItemRangeSQL))
            {
                // The resolved text is stored back through the property, so the next call resolves
                // the stored result again.
                ContItemRangeSQL = FormulaResolver.GetFormulaResolvedBy(ContItemRangeSQL, FormulaType.Filter);

                // The range is a list of filter expressions separated by '|#', with empty pieces
                // dropped. 'A|#B' yields two filters, and the basket needs at least one row
                // matching each. The first filter with no match stops the loop.
                string[] strCIRange = ContItemRangeSQL.Split(new string[] { "|#" }, StringSplitOptions.RemoveEmptyEntries);
                System.Data.DataRow[] objItemRow = null;
                foreach (string str in strCIRange)
                {
                    objItemRow = itemData.Select(str);
                    if (objItemRow == null || objItemRow.Length == 0)
                    {
                        isInclude = false;
                        break;
                    }
                }
                if (isInclude)
                {
                    // When refreshProPloyID is true, only the rows matched by the last filter are
                    // tagged with this rule.
                    if (refreshProPloyID)
                    {
                        // 解决商品在多个如果优惠中的时候 购物篮标签默认优惠策略的优惠融合逻辑
                        for (int i = 0; i < objItemRow.Length; i++)
                        {
                            // A row already flagged is skipped. This keeps the policy ID it was
                            // given earlier and stops its name from being wrapped in the
                            // RES_STR_INFO_0030 format a second time on a repeat call.
                            if (!Tools.GetBoolColumnValue(objItemRow[i]["IsSalesPromotion"]))
                            {
                                objItemRow[i]["fchrPromotionPloyID"] = this.fchrSalesPromotionID;//促销策略ID
                                objItemRow[i]["IsSalesPromotion"] = true;//是否满足某一优惠策略
                                objItemRow[i]["fchrItemName"] = string.Format(UFIDA.Retail.Discount.UFIDA_Retail_Discount.RES_STR_INFO_0030, objItemRow[i]["fchrItemName"]);
                            }
                        }
                    }
                    // The outcome is recorded so that PassMustIncludeCheck can report it later
                    // without running the filters again.
                    this.passMustIncludeCheck = MustIncludeCheckResult.Passed;
                }
                else
                {
                    this.passMustIncludeCheck = MustIncludeCheckResult.Failed;
                }
            }
            return isInclude;
        }


        /// <summary>
        /// 检查会员卡类型
        /// </summary>
        /// <param name="currentVipCardClass"></param>
        /// <returns></returns>
        public bool CheckVipCardClass(string currentVipCardClass)
        {
            // For a members-only rule, a configured card-class list with no current card fails,
            // while an empty list, or a current class found in the list, passes. Matching is a
            // case-insensitive substring search in the stored ID text, so 'b2' is found in
            // 'A1,B2'.
            if (fbitOnlyVip == 1)//限会员专属
            {
                if (!String.IsNullOrEmpty(strVipCardClassID) && String.IsNullOrEmpty(currentVipCardClass))
                {
                    return false;
                }
                else if (String.IsNullOrEmpty(strVipCardClassID) || (!String.IsNullOrEmpty(currentVipCardClass) && strVipCardClassID.ToLower().IndexOf(currentVipCardClass.ToLower()) != -1))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            else
            {
                // For other rules, a configured list that does not contain the current class
                // fails, and an empty list passes any card.
                if (!String.IsNullOrEmpty(strVipCardClassID) && strVipCardClassID.ToLower().IndexOf(currentVipCardClass.ToLower()) == -1)
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Reports the outcome of the last MoneyCheckMustIncludeItems call that had a range to
        /// check.
        /// </summary>
        public MustIncludeCheckResult PassMustIncludeCheck
        {
            get
            {
                return this.passMustIncludeCheck;
            }
        }

        /// <summary>
        /// 商品范围
        /// </summary>
        public string ItemRange
        {
            get
            {
                return fchrItemRangeSQLText;
            }
        }
        /// <summary>
        /// 满足条件
        /// </summary>
        public string Condition
        {
            get
            {
                // Translates the stored condition code into the token DiscounMoney.ItemAccount
                // switches on; for example, '7' becomes 'MNAndM'. An empty or unlisted code yields
                // 'W'.
                string strCondition = "W";
                switch (fchrCondition)
                {
                    case "1":
                        strCondition = "M";
                        break;
                    case "4":
                        strCondition = "N";
                        break;
                    case "5":
                        strCondition = "MN";
                        break;
                    case "3":
                        strCondition = "MAndM";
                        break;
                    case "13":
                        strCondition = "MNAndN";
                        break;
                    case "7":
                        strCondition = "MNAndM";
                        break;
                    case "15":
                        strCondition = "MNAndMN";
                        break;
                    case "12":
                        strCondition = "NAndN";
                        break;
                    case "0":
                        strCondition = "CXJ";
                        break;
                    default:
                        strCondition = "W";
                        break;
                }
                return strCondition;
            }
        }

        /// <summary>
        /// 类型代码,用于对促销语区分之用
        /// </summary>
        public string TypeCode
        {
            get
            {
                // Keeps the part of Condition before the first 'And'. 'MNAndM' becomes 'MN^M' and
                // then 'MN', 'NAndN' becomes 'N', and a token without 'And', such as 'CXJ', comes
                // back whole.
                string str = Condition.Replace("And", "^");
                return str.Split("^".ToCharArray())[0];
            }
        }
        /// <summary>
        /// 促销策略编码
        /// </summary>
        public string SalesPromotionTitle
        {
            get
            {
                return fchrSalesPromotionTitle;
            }
            set
            {
                fchrSalesPromotionTitle = value;
            }
        }

        /// <summary>
        /// 促销策略名称
        /// </summary>
        public string SalesPromotionName
        {
            get
            {
                return fchrSalesPromotionName;
            }
            set
            {
                fchrSalesPromotionName = value;
            }
        }
        /// <summary>
        /// 促销策划名称
        /// </summary>
        public string BluePrintName
        {
            get
            {
                return fchrBluePrintName;
            }
            set
            {
                fchrBluePrintName = value;
            }
        }
        /// <summary>
        /// 促销策划ID
        /// </summary>
        public string BluePrintID
        {
            get
            {
                return fchrBluePrintID;
            }
            set
            {
                fchrBluePrintID = value;
            }
        }
        /// <summary>
        /// 促销策略ID
        /// </summary>
        public string SalesPromotionID
        {
            // This is the ID that MoneyCheckMustIncludeItems writes into the fchrPromotionPloyID
            // column of tagged rows.
            get
            {
                return fchrSalesPromotionID;
            }
            set
            {
                fchrSalesPromotionID = value;
            }
        }

        /// <summary>
        /// 享受商品区域ＳＱＬ
        /// </summary>
        public string ItemAreaSQL
        {
            get
            {
                return fchrItemAreaSQL;
            }
            // Assigning here bypasses the formula resolution and the ignoreItemRange suffix that
            // Initialize applies.
            set
            {
                fchrItemAreaSQL = value;
            }
        }

        /// <summary>
        /// 必含商品区域ＳＱＬ
        /// </summary>
        public string ContItemRangeSQL
        {
            get
            {
                return fchrContItemRangeSQL;
            }
            // MoneyCheckMustIncludeItems also writes through this setter when it resolves the
            // range again.
            set
            {
                fchrContItemRangeSQL = value;
            }
        }

        /// <summary>
        /// 优惠类型ID
        /// </summary>
        public string PreferentialQuomodoID
        {
            get
            {
                return fchrPreferentialQuomodoID;
            }
            // Changing the ID after Initialize does not repeat the ignoreItemRange lookup, which
            // is keyed by this ID.
            set
            {
                fchrPreferentialQuomodoID = value;
            }
        }

        /// <summary>
        /// 获取享受模式
        /// </summary>
        public string QuomodoMode
        {
            get
            {
                // Maps mode codes 0 to 5 to one-character labels and any other code to '空'.
                // IsQuomodoUser relies on code 1 mapping to '价'.
                string str = "";
                switch (ftinPromotionUnitMode)
                {
                    case 0:
                        str = "无";
                        break;
                    case 1:
                        str = "价";
                        break;
                    case 2:
                        str = "率";
                        break;
                    case 3:
                        str = "额";
                        break;
                    case 4:
                        str = "赠";
                        break;
                    case 5:
                        str = "语";
                        break;
                    default:
                        str = "空";
                        break;
                }
                return str;
            }
        }

        /// <summary>
        /// 享受模式 代码
        /// </summary>
        public int QuomodoModeCode
        {
            get
            {
                return ftinPromotionUnitMode;
            }
            // Setting the code changes QuomodoMode, and so changes whether IsQuomodoUser applies
            // the VIP rule.
            set
            {
                ftinPromotionUnitMode = value;
            }
        }

        /// <summary>
        /// 优惠类型名称
        /// </summary>
        public string QuomodoName
        {
            get
            {
                // Filled from the fchrPromotionUnitName column by Initialize.
                return schrQuomodoName;
            }
            set
            {
                schrQuomodoName = value;
            }
        }
    }
    #endregion
}
