/*
 * Turns a report DataSet of VIP consumption rows (Frequency, ConsumerCount, Amount) into a table
 * with an AverageAmount column. GetVipConsumeFrequencyTable reads the "frequency" and
 * "containsNoConsume" query controls. With no frequency text, it fills AverageAmount on each
 * source row. Otherwise it builds a sorted bucket string and groups the rows by the bucket that
 * holds their Frequency, then swaps the first table for an aggregated one ordered by bucket start.
 * Any exception is shown in a message box, and the DataSource is returned in whatever state it had
 * reached.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using UFIDA.Retail.Common;
using UFIDA.Retail.Report;
using UFIDA.Retail.Components;

namespace UFIDA.Retail.VipDoWith
{
    public class VipReportConsumeFrequency
    {
        #region Public methods

        public DataSet GetVipConsumeFrequencyTable(object sender, ReportEventArgs e)
        {
            try
            {
                ExTextBox textBox = e.QueryControls["frequency"] as ExTextBox;
                // Without a frequency control the DataSource comes back untouched, before any
                // column is added.
                if (textBox == null)
                {
                    return e.DataSource;
                }

                ExComboBox comboBox = e.QueryControls["containsNoConsume"] as ExComboBox;
                bool containsNoConsume = comboBox.ControlValue == "1";

                DataTable dtSource = e.DataSource.Tables[0];
                // The column is added before the empty check, so an empty result still carries
                // AverageAmount.
                dtSource.Columns.Add("AverageAmount", typeof(double));
                if (dtSource.Rows.Count == 0)
                {
                    return e.DataSource;
                }

                string frequencyText = textBox.ControlValue;
                
                if (string.IsNullOrEmpty(frequencyText))
                {
                    this.ComputeAverageAmount(dtSource);
                }
                else
                {
                    // Example: "5,1,3" with no-consume included becomes
                    // "0,1,2-3,4-5,6-2147483647".
                    string formatedText = this.FormatFrequancyText(frequencyText, containsNoConsume);
                    DataTable dtTarget = this.ComputeAverageAmount(formatedText, dtSource);
                    if (dtTarget.Rows.Count > 0)
                    {
                        // Only the last bucket ends at int.MaxValue, so removing "-2147483647"
                        // leaves e.g. "6" followed by the resource text.
                        string strFre = Convert.ToString(dtTarget.Rows[dtTarget.Rows.Count - 1]["Frequency"]);
                        dtTarget.Rows[dtTarget.Rows.Count - 1]["Frequency"] = strFre.Replace("-" + int.MaxValue.ToString(), UFIDA_Retail_VipDoWith.RES_STR_INFO_0004);
                    }
                    // The aggregated table replaces the source table at index 0.
                    e.DataSource.Tables.RemoveAt(0);
                    e.DataSource.Tables.Add(dtTarget);
                }
                
            }
            catch (Exception ex)
            {
                RetailMessageBox.ShowError(ex.Message);
            }
            return e.DataSource;
        }

        #endregion        

        #region Help methods

        /// <summary>
        /// Parses the comma list and drops blanks, zeros and duplicates, then sorts what is left.
        /// It emits contiguous buckets in which each value closes a bucket, and the list ends with
        /// an open bucket. A non-numeric item makes Convert.ToInt32 throw, which the caller's catch
        /// reports.
        /// </summary>
        private string FormatFrequancyText(string frequencyText, bool containsNoConsume)
        {
            string[] itemValues = frequencyText.Split(',');
            List<int> list = new List<int>();
            foreach (string item in itemValues)
            {
                if (string.IsNullOrEmpty(item.Trim()))
                {
                    continue;
                }
                int value = Convert.ToInt32(item.Trim());
                if (!list.Contains(value) && value != 0)
                {
                    list.Add(value);
                }
            }
            list.Sort();
            string strResult = string.Empty;
            if (containsNoConsume)
            {
                strResult = "0";
            }
            // The leading "1..n" bucket is written only when the smallest value is positive.
            if (list.Count > 0 && list[0] > 0)
            {
                if (containsNoConsume)
                {
                    strResult += ",";
                }
                int value = Convert.ToInt32(list[0]);
                // A smallest value of 1 gives the single bucket "1", and 4 gives "1-4".
                if (value == 1)
                {
                    strResult += "1";
                }
                else
                {
                    strResult = strResult + "1" + "-" + value.ToString();
                }
            }
            for (int i = 1; i < list.Count; i++)
            {
                // Each bucket starts one past the previous value; when that equals the current
                // value the bucket is a single number, e.g. 3 then 4 gives ",4".
                int prevFre = list[i - 1] + 1;
                int frequency = list[i];
                if (prevFre == frequency)
                {
                    strResult = strResult + "," + prevFre.ToString();
                }
                else
                {
                    strResult += string.Format(",{0}-{1}", prevFre, frequency);
                }               
            }
            if (list.Count > 0)
            {
                // The final bucket covers everything above the largest value.
                strResult += string.Format(",{0}-{1}", list[list.Count-1]+1, int.MaxValue);
            }

            return strResult;
        }

        /// <summary>
        /// Keys the Hashtable by each bucket string, assigns every source row to its bucket, and
        /// aggregates through FillTargetTable.
        /// </summary>
        private DataTable ComputeAverageAmount(string frequencyText, DataTable dtSource)
        {
            string[] itemValues = frequencyText.Split(',');
            Hashtable htFrequency = new Hashtable();
            foreach (string item in itemValues)
            {
                if (!htFrequency.Contains(item))
                {
                    htFrequency.Add(item, new List<DataRow>());
                }
            }

            foreach (DataRow row in dtSource.Rows)
            {
                int frequency = Convert.ToInt32(row["Frequency"]);

                List<DataRow> frequencyList = this.GetFrequencyList(frequency, htFrequency);
                // A row whose Frequency fits no bucket, such as 0 when no-consume is excluded,
                // joins no bucket. It is still counted in the totals that FillTargetTable takes
                // from dtSource.
                if (frequencyList != null)
                {
                    frequencyList.Add(row);
                }
            }

            DataTable dtTarget = this.FillTargetTable(dtSource, htFrequency);
            // Hashtable key order is unspecified, so the rows are ordered by the integer
            // FrequencyStart and not by the bucket text.
            DataView dvTarget = new DataView(dtTarget);
            dvTarget.Sort = "FrequencyStart";
            return dvTarget.ToTable();
        }

        /// <summary>
        /// Clone copies the source schema, AverageAmount included, so each output row has the same
        /// columns plus FrequencyStart.
        /// </summary>
        private DataTable FillTargetTable(DataTable dtSource, Hashtable htFrequency)
        {
            DataTable dtTarget = dtSource.Clone();
            dtTarget.Columns.Add("FrequencyStart", typeof(int));
            // Totals come from every source row, so the bucket percentages do not sum to 100 when
            // some rows were left out.
            int allConsumerCount = this.GetTotalConsumerCount(dtSource);
            double allAmout = this.GetTotalAmount(dtSource);
            foreach (string key in htFrequency.Keys)
            {
                DataRow rowTarget = dtTarget.NewRow();
                rowTarget["Frequency"] = key;

                double consumerCount = 0;
                double amount = 0;
                int fenzi = 0;

                List<DataRow> currentRows = htFrequency[key] as List<DataRow>;
                foreach (DataRow rowCurrent in currentRows)
                {
                    int conCount = Convert.ToInt32(rowCurrent["ConsumerCount"]);
                    int fre = Convert.ToInt32(rowCurrent["Frequency"]);
                    consumerCount += conCount;
                    amount += Convert.ToDouble(rowCurrent["Amount"]);
                    // fenzi is the total visit count of the bucket. Example: rows (freq 2, count
                    // 3, amount 60) and (freq 3, count 1, amount 30) give fenzi 9, amount 90 and
                    // an average of 10 per visit.
                    fenzi += conCount * fre;
                }
                
                rowTarget["FrequencyStart"] = this.GetFrequencyStart(key);
                rowTarget["ConsumerCount"] = consumerCount;
                rowTarget["ConsumerCountPercent"] = allConsumerCount == 0 ? 0 : Convert.ToDouble(consumerCount) / allConsumerCount * 100;
                rowTarget["Amount"] = amount;
                rowTarget["AmountPercent"] = allAmout == 0 ? 0 : amount / allAmout * 100;
                // The "0" bucket has fenzi 0, so its average is 0 rather than a division by zero.
                rowTarget["AverageAmount"] = fenzi == 0?0:amount/fenzi;
                dtTarget.Rows.Add(rowTarget);
            }

            return dtTarget;
        }

        /// <summary>
        /// Returns the lower bound of a bucket key: "4-5" gives 4 and "0" gives 0.
        /// </summary>
        private int GetFrequencyStart(string key)
        {
            if (!key.Contains("-"))
            {
                return Convert.ToInt32(key);
            }
            else
            {
                int start = Convert.ToInt32(key.Split('-')[0]);
                return start;
            }
        }

        private double GetTotalAmount(DataTable dtSource)
        {
            double sum = 0;
            foreach (DataRow row in dtSource.Rows)
            {
                sum += Convert.ToDouble(row["Amount"]);
            }

            return sum;
        }

        private int GetTotalConsumerCount(DataTable dtSource)
        {
            int sum = 0;
            foreach (DataRow row in dtSource.Rows)
            {
                sum += Convert.ToInt32(row["ConsumerCount"]);
            }

            return sum;
        }

        /// <summary>
        /// Scans the keys linearly. A single-number key matches by string equality, and a range key
        /// matches inclusively on both ends. The buckets from FormatFrequancyText do not overlap,
        /// so at most one matches; null means no bucket fits.
        /// </summary>
        private List<DataRow> GetFrequencyList(int frequency, Hashtable htFrequency)
        {
            foreach (string item in htFrequency.Keys)
            {
                if (!item.Contains("-"))
                {
                    if (item == frequency.ToString())
                    {
                        return htFrequency[item] as List<DataRow>;
                    }
                    else
                    {
                        continue;
                    }
                }
                string[] itemValues = item.Split('-');
                int startFrequency = Convert.ToInt32(itemValues[0]);
                int endFrequency = Convert.ToInt32(itemValues[1]);

                if (frequency <= endFrequency && frequency >= startFrequency)
                {
                    return htFrequency[item] as List<DataRow>;
                }
            }

            return null;
        }

        #endregion

        #region 计算平均金额 

        /// <summary>
        /// Used when no buckets were requested. Each row's average is Amount / Frequency /
        /// ConsumerCount, e.g. 100 / 2 / 5 = 10. A row with Frequency 0 gets 0.
        /// </summary>
        private void ComputeAverageAmount(DataTable dtSource)
        {
            foreach (DataRow dataRow in dtSource.Rows)
            {
                double Frequency = Convert.ToDouble(dataRow["Frequency"]);
                double ConsumerCount = Convert.ToDouble(dataRow["ConsumerCount"]);
                double Amount = Convert.ToDouble(dataRow["Amount"]);
                if (Frequency == 0)
                {
                    dataRow["AverageAmount"] = 0;
                }
                else
                {
                    dataRow["AverageAmount"] = Amount / Frequency / ConsumerCount;

                }
            }
        }


        #endregion 
    }
}
