/*
 * Lays out a receipt template for printing by walking the template's visible sections in order and
 * splitting the output into fixed-height pages. Sections before the first detail section are
 * collected as a header. Sections flagged for every page are repeated after each page break inside
 * the details. Detail sections, those bound to the RetailVouchDetail or ReturnVouchDetail table,
 * are emitted line by line with a running money subtotal per page, and the sections after them
 * follow once. The same paging walk appears in four public methods, which produce plain text, a
 * mixed list of images and strings, a list of images, or images with page markers, each keeping
 * its own local counters and flags.
 */
using System;
using System.Collections.Generic;
using System.Text;
using UFIDA.Retail.Common;
using UFIDA.Retail.PosPrint.Common.Layout;
using UFIDA.Retail.PosPrint.Interfaces;
using System.Data;
using System.Drawing;

namespace UFIDA.Retail.PosPrint.Common
{
    /// <summary>
    /// Holds no layout state of its own apart from the cached instance; each layout method reads
    /// the sections of the ReportLayoutElement it is given and the data tables reached through the
    /// context.
    /// </summary>
    class FormatPrintHelper
    {
        /// <summary>
        /// Cached instance, created on the first read of Instance and reused afterwards.
        /// </summary>
        private static FormatPrintHelper _instance;

        public static FormatPrintHelper Instance
        {
            get
            {
                // Creates the helper on first access; every later read returns that same object.
                if (_instance == null)
                {
                    _instance = new FormatPrintHelper();
                }
                return _instance;
            }
        }

        /// <summary>
        /// 小票打印格式
        /// </summary>
        /// <param name="context"></param>
        /// <param name="layoutElement"></param>
        /// <returns></returns>
        public string TextPrint(IValueParseContext context, ReportLayoutElement layoutElement)
        {
            // Collects the whole printed text; lines are joined with CRLF, and a separator is
            // added only when the text is already non-empty.
            StringBuilder resultText = new StringBuilder();
            // Lines of IsEveryPage sections, replayed at the top of each new page that starts
            // inside the details.
            StringBuilder printEveryPageText = new StringBuilder();
            // Lines of the sections seen before any detail line, emitted once when the first
            // detail section arrives.
            StringBuilder printHeadText = new StringBuilder();
            List<string> sectionTextList = new List<string>();
            // All detail lines of every detail section so far; detailRow indexes into it and keeps
            // going across sections, so a second detail section prints only its own newly added
            // lines.
            List<string> detailTexts = new List<string>();
            int everyPageRowCount = 0;
            // Despite its name, this counts the lines held in printHeadText; it is added to
            // totalRow when the header is emitted.
            int printEveryPageRow = 0;
            // Total number of detail lines added to detailTexts so far, used as the loop end for
            // the current detail section.
            int allDetailRow = 0;
            int detailRow = 0;
            // Lines used on the current page; reset to zero at each page break and compared with
            // printLineCount to decide when a page is full.
            int totalRow = 0;  //打印内容文本行
            // Becomes true once any detail line is out; from then on, non-detail sections stop
            // going into the header and are printed as trailing sections.
            bool isPrintDetail = false;
            // True after the last line of the current detail section; while set, IsEveryPage
            // sections are no longer stored and print once as trailing sections instead.
            bool isDetailEnd = false;
            // False while detail lines have been printed without a subtotal line after them; the
            // trailing branch writes the pending subtotal when it sees false.
            bool isHaveBrief = true;
            // True when a page break inside the details has already written the every-page lines
            // for the new page, so a following detail section does not write them again.
            bool isPrintEveryPageText = false;
            // Stays true unless the last detail line did not end a page; only then can a following
            // detail section open with the every-page lines.
            bool isPrintSum = true;
            // Money total of the detail items on the current page, cleared at each page break.
            float briefSum = 0;
            int printLineCount = 0;
            // With subtotals on, one line per page is kept free for the subtotal line:
            // PrintLineCount 10 makes the details break after 9 lines and the subtotal becomes the
            // 10th.
            if (layoutElement.IsPrintBrief)
            {
                printLineCount = layoutElement.PrintLineCount - 1;
            }
            else
            {
                printLineCount = layoutElement.PrintLineCount;
            }
            string blankText = string.Empty;
            //遍历控制行
            foreach (SectionLayoutElement sectionLayout in layoutElement.Children)
            {
                // Hidden sections are skipped entirely and add nothing to any buffer or counter.
                if (sectionLayout.Visible)
                {
                    // One string per printed line of the section; for a detail section this covers
                    // the lines of every data row.
                    sectionTextList = sectionLayout.GetPrintTexts();
                    int sectionSum = sectionTextList.Count;
                    // A section that yields no lines is skipped before any buffer or flag is
                    // touched.
                    if (sectionSum == 0)
                    {
                        continue;
                    }
                    // Until the first detail line is out, each non-detail section is stored as
                    // header, IsEveryPage ones included, which the next branch also stores as
                    // every-page lines.
                    if (!isPrintDetail && sectionLayout.TableName != "RetailVouchDetail" && sectionLayout.TableName != "ReturnVouchDetail")
                    {
                        foreach (string s in sectionTextList)
                        {
                            if (printHeadText.Length != 0)
                            {
                                printHeadText.Append("\r\n");
                            }
                            printHeadText.Append(s);
                        }
                        printEveryPageRow += sectionSum;
                    }
                    //每页都打印的行
                    if (sectionLayout.IsEveryPage && !isDetailEnd)
                    {
                        foreach (string s in sectionTextList)
                        {
                            if (printEveryPageText.Length != 0)
                            {
                                printEveryPageText.Append("\r\n");
                            }
                            printEveryPageText.Append(s);
                        }
                        everyPageRowCount += sectionSum;
                    }
                    else if (sectionLayout.TableName == "RetailVouchDetail" || sectionLayout.TableName == "ReturnVouchDetail")
                    {
                        // Looks the rows up by data source and table name; if any link is missing,
                        // the section is skipped and none of its lines are printed.
                        DataTable dt = GetDataTable(context, sectionLayout.DataSourceName, sectionLayout.TableName);
                        if (dt == null)
                        {
                            continue;
                        }
                        // The first detail section writes the stored header and counts its lines
                        // on the page.
                        if (!isPrintDetail)
                        {
                            if (resultText.Length != 0)
                            {
                                resultText.Append("\r\n");
                            }
                            resultText.Append(printHeadText.ToString());
                            totalRow += printEveryPageRow;

                        }
                        else if (isPrintDetail && !isPrintEveryPageText)
                        {
                            if (isPrintSum)
                            {
                                if (resultText.Length != 0)
                                {
                                    resultText.Append("\r\n");
                                }
                                resultText.Append(printEveryPageText.ToString());
                                totalRow += everyPageRowCount;
                            }

                        }
                        // Cleared so IsEveryPage sections after this point are stored again until
                        // this section's last line.
                        isDetailEnd = false;
                        // Number of data rows behind this section's lines, used only to work out
                        // how many lines each row takes.
                        int detailItemCount = dt.Rows.Count;
                        // Index of the next data row whose amount goes into the subtotal; starts
                        // at 0 for each detail section.
                        int brief = 0;
                        // The section's lines are appended to the shared list, so its indexes
                        // continue after earlier detail sections.
                        detailTexts.AddRange(sectionTextList);
                        allDetailRow += sectionSum;
                        // Lines per data row: 6 lines for 3 rows gives 2. A table with no rows
                        // makes this division throw DivideByZeroException, and fewer lines than
                        // rows gives 0, which makes the modulo below throw when subtotals are on.
                        int detailItemRow = sectionSum / detailItemCount;
                        // Starts from where the previous detail section stopped, so the loop
                        // covers exactly the lines just added.
                        for (; detailRow < allDetailRow; detailRow++)
                        {
                            if (resultText.Length != 0)
                            {
                                resultText.Append("\r\n");
                            }
                            resultText.Append(detailTexts[detailRow]);
                            totalRow++;
                            isPrintDetail = true;
                            if (layoutElement.IsPrintBrief)
                            {
                                if ((detailRow + 1) % detailItemRow == 0)
                                {
                                    // Sales details raise the subtotal and return details lower
                                    // it.
                                    if (sectionLayout.TableName == "RetailVouchDetail")
                                    {
                                        briefSum += GetMoney(dt, brief);
                                    }
                                    else
                                    {
                                        briefSum -= GetMoney(dt, brief);
                                    }
                                    brief++;
                                }
                            }

                            // Marks a pending subtotal, since detail lines were printed after the
                            // last subtotal line.
                            isHaveBrief = false;
                            // After this section's last line, the every-page lines stop being
                            // stored, and isPrintSum stays false unless this same line also fills
                            // the page.
                            if (detailRow == allDetailRow - 1)
                            {
                                isDetailEnd = true;
                                isPrintSum = false;
                            }
                            // The page is full: write the subtotal, pad with Height minus
                            // PrintLineCount blank lines, then start a new page. For example,
                            // Height 30 and PrintLineCount 25 give 5 blank lines between pages.
                            if (totalRow == printLineCount)
                            {
                                if (layoutElement.IsPrintBrief)
                                {

                                    // The subtotal line is not counted in totalRow because the
                                    // counter is reset to zero just after.
                                    resultText.Append("\r\n");
                                    resultText.Append(CreateBriefSumText(briefSum));
                                    isHaveBrief = true;
                                }
                                blankText = CreateBlankText(layoutElement.Height - layoutElement.PrintLineCount);//创建空行
                                resultText.Append("\r\n");
                                resultText.Append(blankText);
                                totalRow = 0;
                                briefSum = 0;

                                // A new page opens with the every-page lines only while detail
                                // lines remain; after the last one, the trailing sections start
                                // the new page.
                                if (detailRow != allDetailRow - 1)
                                {
                                    resultText.Append("\r\n");
                                    resultText.Append(printEveryPageText.ToString());
                                    totalRow += everyPageRowCount;
                                    isPrintEveryPageText = true;
                                }
                                else
                                {
                                    isPrintEveryPageText = false;
                                }
                                isPrintSum = true;
                            }
                        }
                    }
                    else 
                    {
                        // Non-detail sections that come before any detail line were already taken
                        // into the header, so they are not printed here.
                        if (!isPrintDetail)
                        {
                            continue;
                        }
                        // The first trailing section after the details closes them with the
                        // current page's subtotal, which takes one line.
                        if (layoutElement.IsPrintBrief && !isHaveBrief)
                        {
                            resultText.Append("\r\n");
                            resultText.Append(CreateBriefSumText(briefSum));
                            totalRow++;
                            isHaveBrief = true;
                        }
                        // When the section will reach the page limit, it is written line by line
                        // so a break can fall in its middle; the break itself tests the full
                        // PrintLineCount rather than printLineCount.
                        if (totalRow + sectionSum >= printLineCount)
                        {
                            foreach (String t in sectionTextList)
                            {
                                if (resultText.Length != 0)
                                {
                                    resultText.Append("\r\n");
                                }
                                resultText.Append(t);
                                totalRow++;
                                // A break here only resets the counter and pads; no subtotal and
                                // no every-page lines are written after it.
                                if (totalRow >= layoutElement.PrintLineCount)
                                {
                                    totalRow = 0;
                                    resultText.Append("\r\n");
                                    blankText = CreateBlankText(layoutElement.Height - layoutElement.PrintLineCount);//创建空行
                                    resultText.Append(blankText);
                                }
                            }
                        }
                        else
                        {
                            // The section fits on the current page, so all its lines are written
                            // and counted.
                            foreach (String t in sectionTextList)
                            {
                                if (resultText.Length != 0)
                                {
                                    resultText.Append("\r\n");
                                }
                                resultText.Append(t);
                                totalRow++;
                            }
                        }
                    }
                }
                
            }
            // Pads the last page to Height plus one line: Height 20 with 15 lines used adds 6
            // blank lines, each a CRLF followed by a space; a full page adds nothing.
            blankText = CreateBlankText(layoutElement.Height - totalRow + 1);//创建空行
            resultText.Append(blankText);
            return resultText.ToString();
        }

        /// <summary>
        /// Image打印格式
        /// </summary>
        /// <param name="context"></param>
        /// <param name="layoutElement"></param>
        /// <returns></returns>
        public List<object> TextAndImagePrint(IValueParseContext context, ReportLayoutElement layoutElement)
        {
            // Follows the same paging as TextPrint, but each section gives images when it holds an
            // image element and strings otherwise; the result interleaves Image objects with
            // strings for the subtotals and the padding.
            List<object> pageImageList = new List<object>(); //存储整页的image
            // Every-page items, kept as the objects themselves and replayed at each page break
            // inside the details.
            List<object> everyPageObjectList = new List<object>();
            List<object> sectionPrintImageList = new List<object>();
            List<object> detailImage = new List<object>();
            // Header items; their count is taken from the list size when they are emitted, so no
            // separate header counter is needed.
            List<object> headImageList = new List<object>();
            int everyPageRowCount = 0;
            int allDetailRow = 0;
            int detailRow = 0;
            int totalRow = 0;  //打印内容文本行
            bool isPrintDetail = false;
            bool isDetailEnd = false;
            bool isHaveBrief = true;
            bool isPrintEveryPageText = false;
            bool isPrintSum = true;
            int printLineCount = 0;
            if (layoutElement.IsPrintBrief)
            {
                printLineCount = layoutElement.PrintLineCount - 1;
            }
            else
            {
                printLineCount = layoutElement.PrintLineCount;
            }
            float briefSum = 0;
            string blankText = string.Empty;
            //遍历控制行
            foreach (SectionLayoutElement sectionLayoutElement in layoutElement.Children)
            {
                if (sectionLayoutElement.Visible)
                {
                    // GetSectionItemList returns one item per printed line, whichever type it is,
                    // so the row arithmetic matches TextPrint.
                    sectionPrintImageList = GetSectionItemList(sectionLayoutElement);
                    int sectionItemCount = sectionPrintImageList.Count;
                    if (sectionItemCount == 0)
                    {
                        continue;
                    }
                    // Before any detail item, non-detail sections are stored as header,
                    // IsEveryPage ones included.
                    if (!isPrintDetail && sectionLayoutElement.TableName != "RetailVouchDetail" && sectionLayoutElement.TableName != "ReturnVouchDetail")
                    {
                        headImageList.AddRange(sectionPrintImageList);
                    }

                    //每页都打印的行
                    if (sectionLayoutElement.IsEveryPage && !isDetailEnd)
                    {
                        everyPageObjectList.AddRange(sectionPrintImageList);
                        everyPageRowCount += sectionItemCount;
                    }
                    else if (sectionLayoutElement.TableName == "RetailVouchDetail" || sectionLayoutElement.TableName == "ReturnVouchDetail")
                    {
                        // A missing data source, table or row set skips the section.
                        DataTable dt = GetDataTable(context, sectionLayoutElement.DataSourceName, sectionLayoutElement.TableName);
                        if (dt == null)
                        {
                            continue;
                        }
                        // The first detail section emits the header; a later one emits the
                        // every-page items only when the previous detail section ended exactly on
                        // a page break.
                        if (!isPrintDetail)
                        {
                            pageImageList.AddRange(headImageList);
                            totalRow += headImageList.Count;
                        }
                        else if (isPrintDetail && !isPrintEveryPageText)
                        {
                            if (isPrintSum)
                            {
                                pageImageList.AddRange(everyPageObjectList);
                                totalRow += everyPageRowCount;
                            }
                        }
                        isDetailEnd = false;
                        int detailItemCount = dt.Rows.Count;
                        int detailIndex = 0;
                        // Detail items accumulate across detail sections, and detailRow continues
                        // from the previous section's end.
                        detailImage.AddRange(sectionPrintImageList);
                        allDetailRow += sectionItemCount;
                        // Items per data row; an empty table makes this division throw
                        // DivideByZeroException.
                        int detailItemRow = sectionItemCount / detailItemCount;
                        for (; detailRow < allDetailRow; detailRow++)
                        {
                            pageImageList.Add(detailImage[detailRow]);
                            totalRow++;
                            isPrintDetail = true;
                            if (layoutElement.IsPrintBrief)
                            {
                                // Adds the amount of a data row after its last item, subtracting
                                // it for return details.
                                if ((detailRow + 1) % detailItemRow == 0)
                                {
                                    if (sectionLayoutElement.TableName == "RetailVouchDetail")
                                    {
                                        briefSum += GetMoney(dt, detailIndex);
                                    }
                                    else
                                    {
                                        briefSum -= GetMoney(dt, detailIndex);
                                    }
                                    detailIndex++;
                                }
                            }
                            isHaveBrief = false;
                            if (detailRow == allDetailRow - 1)
                            {
                                isDetailEnd = true;
                                isPrintSum = false;
                            }
                            // Page full: the subtotal and the padding are added as strings, and a
                            // padding string holds several blank lines while counting as a single
                            // list entry.
                            if (totalRow == printLineCount)
                            {
                                if (layoutElement.IsPrintBrief)
                                {
                                    pageImageList.Add(CreateBriefSumText(briefSum));
                                    isHaveBrief = true;
                                }
                                blankText = CreateBlankText(layoutElement.Height - layoutElement.PrintLineCount);//创建空行
                                pageImageList.Add(blankText);
                                totalRow = 0;
                                briefSum = 0;

                                // The next page opens with the every-page items only while detail
                                // items remain.
                                if (detailRow != allDetailRow - 1)
                                {
                                    pageImageList.AddRange(everyPageObjectList);
                                    totalRow += everyPageRowCount;
                                    isPrintEveryPageText = true;
                                }
                                else
                                {
                                    isPrintEveryPageText = false;
                                }
                                isPrintSum = true;
                            }

                        }
                    }
                    else 
                    {
                        if (!isPrintDetail)
                        {
                            continue;
                        }
                        // Writes the pending subtotal before the first trailing section after the
                        // details.
                        if (layoutElement.IsPrintBrief && !isHaveBrief)
                        {
                            pageImageList.Add(CreateBriefSumText(briefSum));
                            totalRow++;
                            isHaveBrief = true;
                        }
                        // A section that reaches the page limit is added item by item, with a
                        // padding string inserted when the full PrintLineCount is reached.
                        if (totalRow + sectionItemCount >= printLineCount)
                        {
                            foreach (object obj in sectionPrintImageList)
                            {
                                pageImageList.Add(obj);
                                totalRow++;
                                if (totalRow >= layoutElement.PrintLineCount)
                                {
                                    totalRow = 0;
                                    //创建空行
                                    blankText = CreateBlankText(layoutElement.Height - layoutElement.PrintLineCount);
                                    pageImageList.Add(blankText);
                                }
                            }
                        }
                        else
                        {
                            // Fits on the page: all items are added at once and counted.
                            pageImageList.AddRange(sectionPrintImageList);
                            totalRow += sectionItemCount;
                        }
                    }
                }

            }
            //创建空行
            blankText = CreateBlankText(layoutElement.Height - totalRow);
            // The final padding string is added even when empty: Height 20 with 15 items gives 5
            // blank lines, one fewer than TextPrint adds.
            pageImageList.Add(blankText);
            return pageImageList;
        }

        public List<Image> ImagePrint(IValueParseContext context, ReportLayoutElement layoutElement)
        {
            // Holds the pages as one flat list of images: header, details, subtotal images, blank
            // spacer images and trailing sections, in print order.
            List<Image> totalHeadImageList = new List<Image>();   //存储整页的image
            List<Image> everyPageImageList = new List<Image>();
            List<Image> sectionImageList = new List<Image>();
            List<Image> detailImage = new List<Image>();
            List<Image> headImageList = new List<Image>();
            Image blankImage = null;
            int everyPageRowCount = 0;
            int allDetailRow = 0;
            int detailRow = 0;
            // Image rows on the current page; each image counts as one row whatever its pixel
            // height.
            int totalRow = 0;  //打印内容图片行
            bool isPrintDetail = false;
            bool isDetailEnd = false;
            bool isHaveBrief = true;
            bool isPrintEveryPageText = false;
            bool isPrintSum = true;
            int printLineCount = 0;
            if (layoutElement.IsPrintBrief)
            {
                printLineCount = layoutElement.PrintLineCount - 1;
            }
            else
            {
                printLineCount = layoutElement.PrintLineCount;
            }
            float briefSum = 0;

            //遍历控制行(模板中除了最外层控制行除外)
            foreach (SectionLayoutElement sectionLayoutElement in layoutElement.Children)
            {
                if (sectionLayoutElement.Visible)
                {
                    sectionImageList = sectionLayoutElement.GetPrintImages();
                    // Null images are dropped first, so itemCount and every row count below see
                    // only real images.
                    sectionImageList.RemoveAll(CheckImageEqualsNull);
                    int itemCount = sectionImageList.Count;
                    if (itemCount == 0)
                    {
                        continue;
                    }
                    // Before any detail image, non-detail sections are stored as header,
                    // IsEveryPage ones included.
                    if (!isPrintDetail && sectionLayoutElement.TableName != "RetailVouchDetail" && sectionLayoutElement.TableName != "ReturnVouchDetail")
                    {
                        headImageList.AddRange(sectionImageList);
                    }
                    //每页都打印的行
                    if (sectionLayoutElement.IsEveryPage && !isDetailEnd)
                    {
                        everyPageImageList.AddRange(sectionImageList);
                        everyPageRowCount += itemCount;
                    }
                    else if (sectionLayoutElement.TableName == "RetailVouchDetail" || sectionLayoutElement.TableName == "ReturnVouchDetail")
                    {
                        // A missing data source, table or row set skips the section.
                        DataTable dt = GetDataTable(context, sectionLayoutElement.DataSourceName, sectionLayoutElement.TableName);
                        if (dt == null)
                        {
                            continue;
                        }
                        
                        // The first detail section emits the header images and counts them as rows
                        // on the page.
                        if (!isPrintDetail)
                        {
                            totalHeadImageList.AddRange(headImageList);
                            totalRow += headImageList.Count;
                            
                        }
                        else if (isPrintDetail && !isPrintEveryPageText)
                        {
                            if (isPrintSum)
                            {
                                totalHeadImageList.AddRange(everyPageImageList);
                                totalRow += everyPageRowCount;
                            }
                        }
                        isDetailEnd = false;
                        int detailItemCount = dt.Rows.Count;
                        int detailIndex = 0;
                        // Detail images accumulate across detail sections, and detailRow continues
                        // from the previous end.
                        detailImage.AddRange(sectionImageList);
                        allDetailRow += itemCount;
                        // Images per data row; 4 images for 2 rows gives 2, and an empty table
                        // makes the division throw DivideByZeroException.
                        int detailItemRow = itemCount / detailItemCount;
                        for (; detailRow < allDetailRow; detailRow++)
                        {
                            totalHeadImageList.Add(detailImage[detailRow]);
                            totalRow++;
                            isPrintDetail = true;
                            if (layoutElement.IsPrintBrief)
                            {
                                // Adds the row's amount after its last image, subtracting it for
                                // return details.
                                if ((detailRow + 1) % detailItemRow == 0)
                                {
                                    if (sectionLayoutElement.TableName == "RetailVouchDetail")
                                    {
                                        briefSum += GetMoney(dt, detailIndex);
                                    }
                                    else
                                    {
                                        briefSum -= GetMoney(dt, detailIndex);
                                    }
                                    detailIndex++;
                                }
                            }
                            isHaveBrief = false;
                            if (detailRow == allDetailRow - 1)
                            {
                                isDetailEnd = true;
                                isPrintSum = false;
                            }
                            // Page full: a one-row subtotal image and a spacer image end the page,
                            // then the every-page images open the next one while detail images
                            // remain.
                            if (totalRow == printLineCount)
                            {
                                if (layoutElement.IsPrintBrief)
                                {
                                    totalHeadImageList.Add(CreateBriefSumImage(briefSum));
                                    isHaveBrief = true;
                                }
                                // The spacer is added only when Height exceeds PrintLineCount,
                                // since a blank image needs a positive row count.
                                if (layoutElement.Height - layoutElement.PrintLineCount > 0)
                                {
                                    blankImage = CreateBlankImage(layoutElement.Height - layoutElement.PrintLineCount);//空行
                                    totalHeadImageList.Add(blankImage);
                                }
                                totalRow = 0;
                                briefSum = 0;

                                if (detailRow != allDetailRow - 1)
                                {
                                    totalHeadImageList.AddRange(everyPageImageList);
                                    totalRow += everyPageRowCount;
                                    isPrintEveryPageText = true;
                                }
                                else
                                {
                                    isPrintEveryPageText = false;
                                }
                                isPrintSum = true;
                            }
                        
                        }
                    }
                    else 
                    {
                        if (!isPrintDetail)
                        {
                            continue;
                        }
                        // Writes the pending subtotal image before the first trailing section
                        // after the details.
                        if (layoutElement.IsPrintBrief && !isHaveBrief)
                        {
                            totalHeadImageList.Add(CreateBriefSumImage(briefSum));
                            totalRow++;
                            isHaveBrief = true;
                        }

                        // A section that reaches the page limit is added image by image, so a
                        // break can fall inside it.
                        if (totalRow + itemCount >= printLineCount)
                        {
                            foreach (Image t in sectionImageList)
                            {
                                totalHeadImageList.Add(t);
                                totalRow++;
                                // Both conditions are needed for this break, so when Height equals
                                // PrintLineCount, totalRow is not reset here.
                                if (totalRow >= layoutElement.PrintLineCount && layoutElement.Height - layoutElement.PrintLineCount > 0)
                                {
                                    totalRow = 0;
                                    blankImage = CreateBlankImage(layoutElement.Height - layoutElement.PrintLineCount);//空行
                                    totalHeadImageList.Add(blankImage);
                                }
                            }
                        }
                        else
                        {
                            // Fits on the page: all images are added at once.
                            totalHeadImageList.AddRange(sectionImageList);
                            totalRow += itemCount;
                        }
                    }
                }
            }
            // Pads the last page to Height with one blank image; nothing is added when the page is
            // already full or over.
            if (layoutElement.Height - totalRow > 0)
            {
                blankImage = CreateBlankImage(layoutElement.Height - totalRow);  //在尾部加空行
                totalHeadImageList.Add(blankImage);
            }
            return totalHeadImageList;
        }

        /// <summary>
        /// 图片打印格式，分页处插入分页标记
        /// </summary>
        /// <param name="context"></param>
        /// <param name="layoutElement"></param>
        /// <returns></returns>
        public List<object> ImagePosPrint(IValueParseContext context, ReportLayoutElement layoutElement)
        {
            // Follows the same paging as ImagePrint, but the list holds objects so that the
            // "#paging" string can mark the page breaks raised in the detail loop.
            List<object> pageObjectList = new List<object>();   //存储整页的image
            List<Image> everyPageImageList = new List<Image>();
            List<Image> sectionImageList = new List<Image>();
            List<Image> detailImage = new List<Image>();
            List<Image> headImageList = new List<Image>();
            Image blankImage = null;
            int everyPageRowCount = 0;
            int totalRow = 0;  //打印内容图片行
            int detailRow = 0;
            int allDetailRow = 0;
            bool isPrintDetail = false;
            bool isPrintEveryPageText = false;
            bool isHaveBrief = true;
            bool isDetailEnd = false;
            bool isPrintSum = true;
            int printLineCount = 0;
            if (layoutElement.IsPrintBrief)
            {
                printLineCount = layoutElement.PrintLineCount - 1;
            }
            else
            {
                printLineCount = layoutElement.PrintLineCount;
            }
            float briefSum = 0;

            //遍历控制行
            foreach (SectionLayoutElement sectionLayoutElement in layoutElement.Children)
            {
                if (sectionLayoutElement.Visible)
                {
                    // Null images are removed before counting, as in ImagePrint.
                    sectionImageList = sectionLayoutElement.GetPrintImages();
                    sectionImageList.RemoveAll(CheckImageEqualsNull);
                    int itemCount = sectionImageList.Count;
                    if (itemCount == 0)
                    {
                        continue;
                    }
                    // Before any detail image, non-detail sections are stored as header,
                    // IsEveryPage ones included.
                    if (!isPrintDetail && sectionLayoutElement.TableName != "RetailVouchDetail" && sectionLayoutElement.TableName != "ReturnVouchDetail")
                    {
                        headImageList.AddRange(sectionImageList);
                    }
                    //每页都打印的行
                    if (sectionLayoutElement.IsEveryPage && !isDetailEnd)
                    {
                        everyPageImageList.AddRange(sectionImageList);
                        everyPageRowCount += itemCount;
                    }
                    else if (sectionLayoutElement.TableName == "RetailVouchDetail" || sectionLayoutElement.TableName == "ReturnVouchDetail")
                    {
                        // A missing data source, table or row set skips the section.
                        DataTable dt = GetDataTable(context, sectionLayoutElement.DataSourceName, sectionLayoutElement.TableName);
                        if (dt == null)
                        {
                            continue;
                        }

                        if (!isPrintDetail)
                        {
                            // ConvertAll with ImageToObject widens the Image list to object so it
                            // can be added to this list.
                            pageObjectList.AddRange(headImageList.ConvertAll<object>(ImageToObject));
                            totalRow += headImageList.Count;
                        }
                        else if (isPrintDetail && !isPrintEveryPageText)
                        {
                            // A later detail section opens with the every-page images only when
                            // the previous one ended exactly on a page break.
                            if (isPrintSum)
                            {
                                pageObjectList.AddRange(everyPageImageList.ConvertAll<object>(ImageToObject));
                                totalRow += everyPageRowCount;
                            }
                        }
                        isDetailEnd = false;
                        int detailItemCount = dt.Rows.Count;
                        int detailIndex = 0;
                        detailImage.AddRange(sectionImageList);
                        allDetailRow += itemCount;
                        // Images per data row; an empty table makes this division throw
                        // DivideByZeroException.
                        int detailItemRow = itemCount / detailItemCount;
                        for (; detailRow < allDetailRow; detailRow++)
                        {
                            pageObjectList.Add(detailImage[detailRow]);
                            totalRow++;
                            isPrintDetail = true;
                            if (layoutElement.IsPrintBrief)
                            {
                                // Adds the row's amount after its last image, subtracting it for
                                // return details.
                                if ((detailRow + 1) % detailItemRow == 0)
                                {
                                    if (sectionLayoutElement.TableName == "RetailVouchDetail")
                                    {
                                        briefSum += GetMoney(dt, detailIndex);
                                    }
                                    else
                                    {
                                        briefSum -= GetMoney(dt, detailIndex);
                                    }
                                    detailIndex++;
                                }
                            }
                            isHaveBrief = false;
                            if (detailRow == allDetailRow - 1)
                            {
                                isDetailEnd = true;
                                isPrintSum = false;
                            }
                            // Page full: subtotal image, then a spacer image when Height exceeds
                            // PrintLineCount, then the page marker.
                            if (totalRow == printLineCount)
                            {
                                if (layoutElement.IsPrintBrief)
                                {
                                    pageObjectList.Add(CreateBriefSumImage(briefSum));
                                    isHaveBrief = true;
                                }
                                if (layoutElement.Height - layoutElement.PrintLineCount > 0)
                                {
                                    blankImage = CreateBlankImage(layoutElement.Height - layoutElement.PrintLineCount);//空行
                                    pageObjectList.Add(blankImage);
                                }
                                // The marker follows the padding and precedes the next page's
                                // every-page images; breaks inside trailing sections below get
                                // padding but no marker.
                                pageObjectList.Add("#paging");
                                totalRow = 0;
                                briefSum = 0;

                                // The next page opens with the every-page images only while detail
                                // images remain.
                                if (detailRow != allDetailRow - 1)
                                {
                                    pageObjectList.AddRange(everyPageImageList.ConvertAll<object>(ImageToObject));
                                    totalRow += everyPageRowCount;
                                    isPrintEveryPageText = true;
                                }
                                else
                                {
                                    isPrintEveryPageText = false;
                                }
                                isPrintSum = true;
                            }
                        }
                    }
                    else
                    {
                        if (!isPrintDetail)
                        {
                            continue;
                        }
                        // Writes the pending subtotal image before the first trailing section.
                        if (layoutElement.IsPrintBrief && !isHaveBrief)
                        {
                            pageObjectList.Add(CreateBriefSumImage(briefSum));
                            totalRow++;
                            isHaveBrief = true;
                        }

                        // A section that reaches the page limit is added image by image, with a
                        // spacer whenever the full PrintLineCount is reached and Height leaves
                        // room for one.
                        if (totalRow + itemCount >= printLineCount)
                        {
                            foreach (Image t in sectionImageList)
                            {
                                pageObjectList.Add(t);
                                totalRow++;
                                if (totalRow >= layoutElement.PrintLineCount && layoutElement.Height - layoutElement.PrintLineCount > 0)
                                {
                                    totalRow = 0;
                                    blankImage = CreateBlankImage(layoutElement.Height - layoutElement.PrintLineCount);//空行
                                    pageObjectList.Add(blankImage);
                                }
                            }
                        }
                        else
                        {
                            // Fits on the page: all images are widened to object and added at
                            // once.
                            pageObjectList.AddRange(sectionImageList.ConvertAll<object>(ImageToObject));
                            totalRow += itemCount;
                        }
                    }
                }
            }
            // Pads the last page to Height with one blank image, only when rows remain free.
            if (layoutElement.Height - totalRow > 0)
            {
                blankImage = CreateBlankImage(layoutElement.Height - totalRow);  //在尾部加空行
                pageObjectList.Add(blankImage);
            }
            return pageObjectList;
        }

        /// <summary>
        /// Converter for ConvertAll: returns the same Image reference, typed as object.
        /// </summary>
        private static object ImageToObject(Image image)
        {
            return image;
        }

        /// <summary>
        /// 对于部件为ImageLayoutElement的Section，打印image；对于其它部件类型的Section，打印string
        /// </summary>
        /// <param name="sectionLayoutElement"></param>
        /// <returns></returns>
        private List<object> GetSectionItemList(SectionLayoutElement sectionLayoutElement)
        {
            // Sections holding an image element give only their images, nulls removed; all other
            // sections give only their text lines, so a section never mixes both.
            List<object> listObject = new List<object>();
            List<Image> imageList = new List<Image>();
            List<string> textList = new List<string>();
            if (sectionLayoutElement.HasImageLayoutElement())
            {
                imageList = sectionLayoutElement.GetPrintImages();
                imageList.RemoveAll(CheckImageEqualsNull);
                foreach (Image t in imageList)
                {
                    listObject.Add(t);
                }
            }
            else
            {
                textList = sectionLayoutElement.GetPrintTexts();
                foreach (string s in textList)
                {
                    listObject.Add(s);
                }
            }
            return listObject;
        }

        private Image CreateBlankImage(int rowCount)
        {
            // Width is the default image element width and height is one minimum row height per
            // blank row, so 3 rows give three times MinRowLayoutElementHeight pixels; callers pass
            // a positive count because Bitmap rejects a zero or negative height.
            Bitmap img = new Bitmap(ApplicationConstants.DefaultImageLayoutElementWidth, rowCount * ApplicationConstants.MinRowLayoutElementHeight);
            // Uses the same resolution as the other print images so the spacer lines up with them.
            img.SetResolution(ApplicationConstants.ImageResulotion, ApplicationConstants.ImageResulotion);
            Graphics g = Graphics.FromImage(img);
            // Fills the whole bitmap with white.
            g.FillRectangle(new SolidBrush(Color.White), 0, 0, img.Width, img.Height);
            return img;
        }

        private Image CreateBriefSumImage(float briefSum)
        {
            // Formats the amount with the money format from SysPara.
            string brief = briefSum.ToString(SysPara.FormatMoney());
            // The subtotal image is the report width less 12 pixels and one minimum row high.
            Bitmap bitmap = new Bitmap(ApplicationConstants.DefaultReportLayoutElementWidth - 12, ApplicationConstants.MinRowLayoutElementHeight);
            bitmap.SetResolution(ApplicationConstants.ImageResulotion, ApplicationConstants.ImageResulotion);
            Graphics graphics = Graphics.FromImage(bitmap);
            graphics.FillRectangle(new SolidBrush(ApplicationConstants.DefaultLayoutElementBackColor), 0, 0, bitmap.Width, bitmap.Height);
            string tex = UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0001;
            // Measures the label so the amount can be drawn one pixel after its width on the same
            // top line.
            SizeF size = graphics.MeasureString(tex, ApplicationConstants.ImageDefaultFont);
            int width = Convert.ToInt32(size.Width) + 1;
            int height = Convert.ToInt32(size.Height);
            graphics.DrawString(tex, ApplicationConstants.ImageDefaultFont, (new SolidBrush(Color.Black)), 0, 0);
            graphics.DrawString(brief, ApplicationConstants.ImageDefaultFont, (new SolidBrush(Color.Black)), width, 0);
            return bitmap;
        }

        /// <summary>
        /// 创建空行的文本
        /// </summary>
        /// <param name="rowCount"></param>
        /// <returns></returns>
        private string CreateBlankText(int rowCount)
        {
            // Each blank row is a CRLF followed by a space, so the text begins with a line break;
            // a count of zero or less returns an empty string.
            StringBuilder blankRow = new StringBuilder();
            for (int i = 0; i < rowCount; i++)
            {
                blankRow.Append("\r\n");
                blankRow.Append(" ");
            }
            return blankRow.ToString();
        }

        private string CreateBriefSumText(float briefSum)
        {
            // Returns the resource label followed directly by the amount in the money format, with
            // no separator added here.
            string brief = briefSum.ToString(SysPara.FormatMoney());
            string b = UFIDA_Retail_PosPrint_Common.RES_STR_INFO_0002;
            return b + brief;
        }

        private DataTable GetDataTable(IValueParseContext context, string dataSourceName, string tableName)
        {
            // Each lookup returns null as soon as the source, the table or its rows are missing,
            // and every caller skips the section on null.
            IReportDataSource dataSource = context.TemplateDocument.GetDataSource(dataSourceName);
            if (dataSource == null)
            {
                return null;
            }

            IReportDataSourceTable table = dataSource.GetTable(tableName);
            if (table == null)
            {
                return null;
            }

            DataTable dataTable = table.GetSourceTable(context);
            if (dataTable == null)
            {
                return null;
            }

            return dataTable;
        }

        private float GetMoney(DataTable dt, int index)
        {
            // A row's amount is the sum of its flotEffaceMoney and flotMoney columns as float; a
            // DBNull in either makes Convert.ToSingle throw InvalidCastException, and an index
            // past the last row throws as well.
            return Convert.ToSingle(dt.Rows[index]["flotEffaceMoney"]) + Convert.ToSingle(dt.Rows[index]["flotMoney"]);
        }

        private static bool CheckImageEqualsNull(Image img)
        {
            // Predicate for List.RemoveAll: returns true for a null image so that it is removed.
            if (img != null)
            {
                return false;
            }
            return true;
        }

    }
}
