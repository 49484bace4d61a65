/*
 * Fills a SourceGrid2 grid from XML in one of two formats and records the same report as print
 * markup. The Standard format reads reportlayout/row/cell elements and places plain text cells,
 * honouring column spans. The UDRP format reads column definitions (captions, field names,
 * alignments, widths) from the root element's comma-separated attributes. It then turns each Row,
 * SubTotalRow and TotalRow child into a grid row, collecting all cells as DataCell lists before
 * drawing them in one pass. The drawing methods share the row/column counters, the DRP_* arrays,
 * the visual models and the PrintingData builder, so calls must follow the orders noted on each
 * method.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Xml.XPath;
using System.Xml;
using UFIDA.Retail;
using SourceGrid2;
using SourceGrid2.Cells.Real;
using SourceGrid2.VisualModels;


namespace UFIDA.Retail.Components
{
	/// <summary>
	/// 公共的报表组件，通过设置版面xml配置文件和调用DrawReportLayout()方法对grid进行控制
	/// </summary>
	public sealed class ReportGrid
	{
		/// <summary>
		/// Selects which parser the XML-string overload of DrawReportLayout hands the loaded
		/// document to.
		/// </summary>
		public enum ReportDataFormatType  
		{
			/// <summary>
			/// Layout documents of reportlayout/row elements with cell children.
			/// </summary>
			Standard,
			/// <summary>
			/// Data documents whose root attributes define the columns and whose Row, SubTotalRow
			/// and TotalRow elements carry values.
			/// </summary>
			UDRP,
		}

		/// <summary>
		/// DrawReportLayout compiles the same path as an inline literal, so editing this constant
		/// alone does not change that query.
		/// </summary>
		const string C_XPath_Rows = "descendant::reportlayout/row";

			

		const string C_DRP_XPath_Data = "descendant::Data";
		/// <summary>
		/// The union returns Row and SubTotalRow nodes together in document order, so subtotals are
		/// laid out among data rows and formatted as non-total rows.
		/// </summary>
		const string C_DRP_XPath_Row = "descendant::Row | descendant::SubTotalRow";
		/// <summary>
		/// Total rows are selected separately and built after all other rows, with IsTotal set, so
		/// they can reuse the largest precision seen in each column.
		/// </summary>
		const string C_DRP_XPath_TotalRow = "descendant::TotalRow";
		const string C_DRP_XPath_SubTotalRow = "descendant::SubTotalRow";
		
		/// <summary>
		/// Void construct, call method InitLayoutFile exist in Retail.Components.ReportGrid.cs
		/// </summary>
		public ReportGrid( SourceGrid2.Grid sourceGrid )
			: this( sourceGrid, null )
		{
		}
		/// <summary>
		/// Construct, contains initialize grid based on layout xml file. Call method DrawReportLayout exist in
		/// Retail.Components.ReportGrid.cs
		/// </summary>
		public ReportGrid( SourceGrid2.Grid sourceGrid, string filePath )
		{
			// A null grid is accepted here and only the styling is skipped, but both
			// DrawReportLayout overloads throw later when grid is null.
			grid = sourceGrid;
			printBuilder = new ReportGrid.PrintingData();
			if ( grid != null )
			{
				SetGridStyle();
			}

			// A missing or nonexistent file leaves layoutPath null; the failure surfaces only when
			// InitLayoutFile throws.
			if ( filePath != null && System.IO.File.Exists(filePath) == true )
				layoutPath = filePath;
		}
		/// <summary>
		/// 打印布局
		/// </summary>
		/// <returns></returns>
		public string GetPrintLayoutXml()
		{
			// Returns the colswidth/colsalign layout element; both attributes are empty until a
			// UDRP draw has set the widths and alignments.
			return printBuilder.GetLayoutXml();
		}
		/// <summary>
		/// 打印数据
		/// </summary>
		/// <returns></returns>
		public string GetPrintDataXml()
		{
			// Returns an empty string until a UDRP draw has written rows; Standard drawing writes
			// nothing to the builder.
			return printBuilder.GetXml();
		}

	//---------------------------------------
	#region 属性
		/// <summary>
		/// 总页数
		/// </summary>
		public int PageCount
		{
			get{return mPageCount;}
		}
		/// <summary>
		/// 当前页索引
		/// </summary>
		public int PageIndex
		{
			// Taken from the PageIndex attribute of the UDRP root element; 0 when absent or not
			// numeric, like PageCount.
			get{return mPageIndex;}
		}
		/// <summary>
		/// 版面文件路径
		/// </summary>
		public string LayoutFilePath
		{
			get{return layoutPath;}
			// A nonexistent path clears the value rather than keeping the old one. An already
			// loaded document is not replaced, because InitLayoutFile loads only while xmlPathDoc
			// is null.
			set 
			{
				if(File.Exists(value))
				{
					layoutPath = value;
				}
				else
				{
					layoutPath = null;
				}
			}
		}
		/// <summary>
		/// 是否多层表头
		/// </summary>
		public bool IsMultiHeaderRow
		{
			// Set by DRP_BuildCaption when adjacent captions are merged; ResetGrid does not touch
			// it.
			get{return mMultiHeaderRow;}
		}
		/// <summary>
		/// Read by DRP_FormatReport, which fixes 1 + LockColumns leading columns, so it must be set
		/// before a UDRP draw to take effect.
		/// </summary>
		public int LockColumns
		{
			set{iLockedCols = value;}
			get{return iLockedCols;}
		}
		public bool AllowSort
		{
			// Read by DrawCell for each column header it creates; false turns off header sorting
			// on every caption cell.
			get{return mAllowSort;}
			set{mAllowSort = value;}
		}
	#endregion

	//---------------------------------------
    #region 公共方法 


        /// <summary>
        /// 读取版面文件
        /// </summary>
        /// <exception cref="System.Exception">文件不存在</exception>
        /// <example><code>
        /// reportgrid.InitLayoutFile();
        /// </code></example>
        public void InitLayoutFile()
        {
            // The file is read only once. After the XML-string overload has loaded a document,
            // this call keeps that document.
            if (xmlPathDoc == null)
            {
                if (layoutPath == null)
                {
                    throw new Exception ( UFIDA_Retail_Components.RES_STR_INFO_0164 ) ;
                }

                // XPathDocument parses the whole file eagerly, so malformed XML throws here rather
                // than during drawing.
                xmlPathDoc = new XPathDocument(layoutPath);
            }
        }

        /// <summary>
        /// 根据版面文件绘报表
        /// </summary>
        public void DrawReportLayout()
        {
            // Requires InitLayoutFile, or the XML-string overload, to have loaded xmlPathDoc
            // first.
            if (grid == null || xmlPathDoc == null)
            {
                throw new Exception( UFIDA_Retail_Components.RES_STR_INFO_0165 );
            }

            XPathNavigator navigator = xmlPathDoc.CreateNavigator();

            XPathExpression exp = navigator.Compile("descendant::reportlayout/row");
            XPathNodeIterator iterator = navigator.Select(exp);
            // The number of layout rows becomes the grid's row count.
            rowsCount = iterator.Count;

            if (rowsCount <= 0)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0166);
            }
            // The column count comes from the first row only; later rows wider than it would index
            // past the grid. Example: cells with colspan 1, 3 and missing give 1 + 3 + 1 = 5
            // columns.
            iterator.MoveNext();
            colsCount = GetCols(iterator.Current);
            if (colsCount <= 0)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0167 );
            }
            // Resizes to rowsCount × colsCount; the fixed rows and columns set by SetGridStyle
            // remain.
            ReDimGrid();
            // The iterator already sits on the first row after MoveNext, so that row is drawn
            // before the loop continues with the rest.
            DrawRow(iterator.Current);
            while (iterator.MoveNext())
            {
                DrawRow(iterator.Current);
            }
        }
        /// <summary>
        /// 根据Xml数据源绘报表
        /// </summary>
        /// <param name="XmlData">Xml数据源</param>
        /// <param name="DataFormat">数据格式类型</param>
        public void DrawReportLayout( string XmlData ,ReportDataFormatType DataFormat )
        {
            if ( grid == null ) throw new Exception( UFIDA_Retail_Components.RES_STR_INFO_0168 );

            // XmlNodeType.Document makes the reader parse XmlData as XML text rather than as a
            // file name.
            XmlTextReader xtr = new XmlTextReader( XmlData , XmlNodeType.Document , null );
            // With no resolver, external DTDs and entities referenced by the data are not fetched.
            xtr.XmlResolver = null;
 
            xmlPathDoc = new XPathDocument( xtr );
            // Clears the grid to 0×0 and zeroes the counters, so rows start again at index 0 for
            // either format.
            ResetGrid();
            // Any other enum value leaves the grid empty after the reset.
            switch( DataFormat )
            {
                case ReportDataFormatType.Standard:
                    DrawReportLayout( );
                    break;
                case ReportDataFormatType.UDRP:
                    DRP_DrawReportLayout();
                    break;
            }
        }
        #endregion

    //---------------------------------------
	#region --私有方法--
        private void ResetGrid()
        {
            grid.Redim(0, 0);
            colIndex = rowsCount = rowIndex = colsCount = 0;
        }
        /// <summary>
        /// 设置报表格样式（固定格式）
        /// </summary>
        private void SetGridStyle()
        {
            // Sizing is left to AutoSize and explicit widths in the UDRP path rather than
            // stretching to the control.
            grid.AutoStretchColumnsToFitWidth = false;

            grid.AutoStretchRowsToFitHeight = false;

            grid.BackColor = Color.White;

            // BorderStyle is assigned again at the end of this method; the later None value is the
            // one that stays.
            grid.BorderStyle = BorderStyle.FixedSingle;

            grid.ContextMenuStyle = (ContextMenuStyle)
                (ContextMenuStyle.CopyPaste | ContextMenuStyle.ClipboardTab);

            // With CustomSort, header clicks do not trigger the grid's built-in sort.
            grid.CustomSort = true;

            // These defaults hold for the Standard path; the UDRP path overrides them through
            // ReDimGrid(1, 1 + LockColumns).
            grid.FixedRows = 1;
            grid.FixedColumns = 1;

            //single row mode
            grid.Selection.SelectionMode = GridSelectionMode.Row;

            grid.BorderStyle = BorderStyle.None;

        }

        /// <summary>
        /// 装载布局文件
        /// </summary>
        /// <param name="filePath"></param>
        private void LoadLayoutFile(string filePath)
        {
            xmlPathDoc = new XPathDocument(filePath);
        }
        /// <summary>
        /// Counts one column per cell plus the extra columns of any span over 1. A span of 0 or 1
        /// counts as one column.
        /// </summary>
        private int GetCols(XPathNavigator oN)
        {
            int iCols = 0;
            DataCell [] cells = GetDataCells( oN );
            // An empty or childless row yields 0, which makes DrawReportLayout throw.
            if( cells == null || cells.Length <= 0 ) return iCols;
            foreach( DataCell cell in cells )
            {
                iCols ++ ;
                if ( cell.ColSpan > 1 ) iCols += cell.ColSpan - 1;
            }
            return iCols;
        }

        private void ReDimGrid()
        {
            // Uses rowsCount and colsCount, which the caller must set first.
            grid.Redim(rowsCount, colsCount);
            grid.AutoStretchColumnsToFitWidth = false;
        }
        /// <summary>
        /// Applies fixed rows and columns after resizing, because the resize comes first in this
        /// overload.
        /// </summary>
        private void ReDimGrid( int iFixedRows , int iFixedCols )
        {
            ReDimGrid();
            grid.FixedRows = iFixedRows;
            grid.FixedColumns = iFixedCols;
        }

        private void AfterDrawReportLayout()
        {
            // AutoSize fits rows and columns to their content first; DRP_SetColWidth then walks
            // the Width list over those columns.
            grid.AutoSize();
            DRP_SetColWidth();
        }
        public void RedrawReport()
        {
        }

        /// <summary>
        /// Converts a collected DataCell into a SourceGrid2 cell at its own Row and Col, so cells
        /// may be drawn in any order.
        /// </summary>
        private void DrawCell(DataCell oCell)
        {
            switch (oCell.cellType)
            {
                case CellType.ColumnHeader:
                    // The top-left corner is typed ColumnHeader by DRP_BuildCaption but is drawn
                    // as a row-header cell.
                    if (oCell.Row == 0 && oCell.Col == 0)
                    {
                        grid[oCell.Row, oCell.Col] = new RowHeader();
                    }
                    else
                    {
                        // Caption cells share vmHeader, which DRP_DrawReportLayout creates before
                        // any caption is drawn.
                        grid[oCell.Row, oCell.Col] = new SourceGrid2.Cells.Real.ColumnHeader(oCell.Tile);

                        ((SourceGrid2.Cells.ICellVirtual)grid[oCell.Row, oCell.Col]).VisualModel = vmHeader;
                        // Spans let a merged caption cover the columns of its group, as set in
                        // DRP_BuildCaption.
                        grid[oCell.Row, oCell.Col].RowSpan = oCell.RowSpan;
                        grid[oCell.Row, oCell.Col].ColumnSpan = oCell.ColSpan;
                        //不允许排序时，关闭列头排序
                        if (!AllowSort)
                        {
                            ((SourceGrid2.Cells.Real.ColumnHeader)grid[oCell.Row, oCell.Col]).EnableSort = false;
                        }

                    }

                    break;
                case CellType.RowHeader:
                    grid[oCell.Row, oCell.Col] = new RowHeader();
                    break;
                // Normal cells take their alignment from vmList by column: grid column 1 uses
                // vmList[0]. vmList must therefore already be built by DRP_BuildCaption, and the
                // cell's own Align field is not used.
                default:
                    grid[oCell.Row, oCell.Col] = new Cell(oCell.Tile);
                    ((SourceGrid2.Cells.ICellVirtual)grid[oCell.Row, oCell.Col]).VisualModel = vmList[oCell.Col - 1];
                    grid[oCell.Row, oCell.Col].RowSpan = oCell.RowSpan;
                    grid[oCell.Row, oCell.Col].ColumnSpan = oCell.ColSpan;
                    break;
            }
        }
        /// <summary>
        /// Standard path: writes one plain text cell per layout cell at row rowIndex, skipping the
        /// columns a span covers.
        /// </summary>
        private void DrawRow(XPathNavigator oRow)
        {
            if (oRow == null)
            {
                return;
            }

            DataCell[] cells = GetDataCells( oRow );
            if( cells.Length > 0 )
            {
                int iCol = 0;
                int iRow = rowIndex;
                foreach( DataCell cell in cells )
                {
                    // Example: a first cell with colspan 3 goes to column 0 with ColumnSpan 3, and
                    // the next cell goes to column 3.
                    grid[ iRow , iCol ] = new Cell( cell.Tile );
                    iCol ++;
                    if ( cell.ColSpan > 1 )
                    {
                        grid[ iRow , iCol - 1 ].ColumnSpan = cell.ColSpan;   
                        iCol += cell.ColSpan - 1;
                    }
                }
            }
            // rowIndex advances even for rows with no cells, keeping grid rows aligned with layout
            // rows.
            rowIndex++ ;
        }
        #region DataCell
        public enum CellType
        {
            ColumnHeader,
            RowHeader,
            Normal
        }
        /// <summary>
        /// Holds one cell's text (Tile), position, spans, kind and formatting between collecting
        /// and drawing.
        /// </summary>
        public struct DataCell
        {
            public int Row ;
            public int Col ;
            public int ColSpan ;
            public int RowSpan ;
            public string Tile ;
            public string Format ;
            public CellType cellType ;
            public Type SysType;
            public ContentAlignment Align;

            /// <summary>
            /// Negative positions and spans are clamped to 0. The constructor defaults every new
            /// cell to Normal, left-aligned and without a format or type.
            /// </summary>
            public DataCell( string title , int icol , int irow , int colspan , int rowspan )
            {
                Tile = title;
                Col = icol > 0 ? icol : 0 ;
                Row = irow > 0 ? irow : 0 ;
                ColSpan = colspan > 0 ? colspan : 0 ;
                RowSpan = rowspan > 0 ? rowspan : 0 ;
                cellType = CellType.Normal;
                Format = "";
                Align = ContentAlignment.MiddleLeft;
                SysType = null;
            }
        }

        /// <summary>
        /// Always returns an array, empty when the row is null or has no children, never null.
        /// </summary>
        private DataCell [] GetDataCells( XPathNavigator oRow )
        {
            ArrayList al = new ArrayList();

            if ( oRow == null )
            {
                return ( DataCell[] )al.ToArray( typeof( DataCell ) );
            }
            if( oRow.HasChildren == false )
            {
                return ( DataCell[] )al.ToArray( typeof( DataCell ) );
            }

            // Only direct child elements named cell with no namespace are read.
            XPathNodeIterator cells = oRow.SelectChildren( "cell" , "" );
            if( cells == null ) return ( DataCell[] )al.ToArray( typeof( DataCell ) );

            int iColIndex = 0;

            while( cells.MoveNext())
            {
                // Col is the cell's position among its siblings, not its grid column after spans.
                // Missing or non-numeric colspan and rowspan become 0.
                DataCell oDataCell = new DataCell(
                    GetAttributeValue( "value" , cells.Current , "" ) , 
                    iColIndex , rowIndex , 
                    GetAttributeValue( "colspan" , cells.Current , 0 ),
                    GetAttributeValue( "rowspan" , cells.Current , 0 ) );
                al.Add( oDataCell );
                iColIndex ++;
            }
            return ( DataCell[] )al.ToArray( typeof( DataCell ) );
        }
        #endregion
        #region 前台UDRP报表类型

        /// <summary>
        /// UDRP path. The order is fixed: column definitions, then grid sizing, captions, data rows
        /// and totals, then drawing. vmList must exist before DrawCell, and totals need precisions
        /// gathered from earlier rows.
        /// </summary>
        private void DRP_DrawReportLayout()
        {
            if (grid == null || xmlPathDoc == null)
            {
                throw new Exception(UFIDA_Retail_Components.RES_STR_INFO_0165);
            }

            XPathNavigator navigator = xmlPathDoc.CreateNavigator();

            // Moves from the root to the document element, whose attributes define the columns.
            navigator.MoveToFirstChild();
            // Split always yields at least one entry, so a missing attribute gives a one-element
            // array holding an empty string.
            DRP_Caption = GetAttributeValue( "Caption" , navigator , "" ).Split(',');
            DRP_Caption2= GetAttributeValue( "Caption2" , navigator , "" ).Split(',');
            DRP_Fields = GetAttributeValue( "TitleField" , navigator , "" ).Split(',');
            DRP_Aligns = GetAttributeValue( "Align" , navigator , "" ).Split(',');
            DRP_Widths = GetAttributeValue( "Width" , navigator , "" ).Split(',');
            // Recreated per draw so precisions from an earlier report do not carry over.
            DRP_Formats = new Hashtable();

            mPageCount = GetAttributeValue( "PageCount" , navigator , 0 );
            mPageIndex = GetAttributeValue( "PageIndex" , navigator , 0 );
            XPathExpression exp = navigator.Compile(C_DRP_XPath_Row);
            XPathNodeIterator iteratorRow = navigator.Select(exp);
            exp = navigator.Compile( C_DRP_XPath_TotalRow );
            XPathNodeIterator iteratorTotal = navigator.Select(exp);

            vmHeader = new SourceGrid2.VisualModels.Header(true);
            vmHeader.TextAlignment = ContentAlignment.MiddleCenter;
            vmHeader.WordWrap = true;

	        // Rows are data and subtotal rows, plus totals, plus 2 caption rows; columns are
	        // captions plus the row-header column. Example: 10 Row, 2 SubTotalRow, 1 TotalRow and
	        // 5 captions give 15 × 6. It returns without drawing when the caption lists differ in
	        // length.
	        if (!DRP_FormatReport(iteratorRow.Count + iteratorTotal.Count + 2, DRP_Caption.Length + 1))
                return;

            ArrayList arrRows = new ArrayList();
            
            int iRow = 0;
            // Data columns start after the fixed leading columns, so the first caption goes to
            // column 1.
            int iCol = iFixedCols;

            // Starts a fresh Data element, discarding print data from any previous draw.
            printBuilder.OpenData();
            printBuilder.SetColsAlign( DRP_Aligns );
            printBuilder.SetColsWidth( DRP_Widths );

            DRP_SetColWidth();
            DRP_BuildCaption( ref arrRows , ref iRow , ref iCol );
            DRP_BuildRow( ref arrRows , ref iRow , ref iCol , iteratorRow , false );
            DRP_BuildRow( ref arrRows , ref iRow , ref iCol , iteratorTotal , true );

            printBuilder.CloseData();

            // Nothing is drawn until every row is collected; each cell carries its own position.
            foreach( Object o in arrRows )
            {
                ArrayList aRow = o as ArrayList;
                if( aRow != null && aRow.Count > 0 )
                {
                    foreach( Object oCell in aRow )
                    {
                        DataCell cell = ( DataCell ) oCell;
                        DrawCell(cell);
                    }
                }
            }

            AfterDrawReportLayout();

        }
        /// <summary>
        /// Applies the Width list to grid columns starting at iFixedCols, one grid column per
        /// entry, in caption order.
        /// </summary>
        private void DRP_SetColWidth()
        {
            if ( DRP_Widths == null || DRP_Widths.Length <= 0 ) return;
            int iCol = iFixedCols;
            int iWidth ;
            foreach( string sWidth in DRP_Widths )
            {
                iWidth = ConvertToInt( sWidth , 0 );
                if ( iWidth == 0 )
                    grid.Columns[iCol].Width = iWidth;
                iCol ++;
            }
        }
        /// <summary>
        /// 返回格式化的字符串
        /// </summary>
        /// <param name="sFormat"></param>
        /// <param name="sValue"></param>
        /// <param name="oType"></param>
        /// <returns></returns>
        private string DRP_GetFormatString( string sFormat , string sValue , out Type oType , int iCol , bool IsTotal )
        {
            oType = null;
            if ( sValue == null || sValue.Length <= 0 ) return "";
            if ( sFormat.Trim() == "" ) return sValue;

            int i = 0;
            int iPrecision = ConvertToInt( sFormat , 0 );
            // Keeps the largest precision seen per grid column, keyed by the column number as a
            // string.
            if ( DRP_Formats != null )
            {
                if ( DRP_Formats.ContainsKey( iCol.ToString() ) )
                {
                    i = Convert.ToInt32(DRP_Formats[iCol.ToString()].ToString());
                    i = iPrecision > i ? iPrecision : i;
                    DRP_Formats[ iCol.ToString() ] = i;
                }
                else
                {
                    DRP_Formats.Add( iCol.ToString() , iPrecision );
                }
            }

            // Totals use the stored maximum. If the column was never seen before, i stays 0 and
            // the total is shown with no decimals.
            if( IsTotal ) iPrecision = i;
            
            // A negative precision on a non-total row shows the raw text without number
            // formatting.
            if ( iPrecision < 0 && IsTotal == false ) return sValue;

            // Text that does not parse as a decimal is shown as 0.
            decimal d = ConvertToDecimal( sValue , 0 );

            oType = typeof( decimal );

            if( iPrecision ==0 ) 
                return d.ToString( "#,##0" , null );

            // Example: value 1234.5 with Format 2 gives "1,234.50" using the current culture's
            // separators. If earlier rows in a column used 1 and 3, that column's total gets 3
            // decimals.
            return d.ToString( "#,##0." + new string('0' , iPrecision) , null );
        }

        /// <summary>
        /// Takes a data-column index (grid column minus iFixedCols). L, R and C match
        /// case-insensitively; anything else or an index out of range gives left alignment.
        /// </summary>
        private ContentAlignment DRP_GetAlign(int iCol)
        {
            if( iCol < 0 || iCol >= DRP_Aligns.Length ) return ContentAlignment.MiddleLeft;
            string sAlign = DRP_Aligns[iCol].Trim().ToUpper();
            
            switch( sAlign )
            {
                case "L":
                    return ContentAlignment.MiddleLeft;
                case "R":
                    return ContentAlignment.MiddleRight;
                case "C":
                    return ContentAlignment.MiddleCenter;
                default:
                    return ContentAlignment.MiddleLeft;
            }
        }

        /// <summary>
        /// Any conversion failure returns the supplied default instead of throwing.
        /// </summary>
        private int ConvertToInt( string sValue , int Default )
        {
            int iRet = Default;
            try
            {
                iRet = Convert.ToInt32(sValue);
            }
            catch
            {
                iRet = Default;
            }
            return iRet;
        }
        private decimal ConvertToDecimal( string sValue , decimal Default )
        {
            decimal dRet = Default;
            try
            {
                dRet = Convert.ToDecimal(sValue);
            }
            catch
            {
                dRet = Default;
            }
            return dRet;
        }
        /// <summary>
        /// Builds one DataCell list per XML row and appends it to ReportRows. Each row also goes to
        /// the print builder, and iRow advances per built row.
        /// </summary>
        private void DRP_BuildRow( ref ArrayList ReportRows , ref int iRow , ref int iCol , 
            XPathNodeIterator oitor , bool IsTotal )
        {
            if ( ReportRows == null || oitor == null ) return;

            while( oitor.MoveNext() )
            {
                Hashtable htRow = new Hashtable();

                // Works on a clone so moving into the row's children leaves oitor ready for its
                // next MoveNext.
                XPathNodeIterator oi = oitor.Clone();
                // Row elements without child elements are skipped and take no grid row.
                if( oi.Current.MoveToFirstChild() == false ) continue;
                ArrayList arrCols = new ArrayList();

                // Column 0 of every row is a row-header cell.
                DataCell oHeaderCell = new DataCell( "" , 0 , iRow , 1 , 1 );
                oHeaderCell.cellType = CellType.RowHeader;
                arrCols.Add( oHeaderCell );
                htRow.Add( 0 , oHeaderCell );

                do
                {
                    // The child element's name is looked up in the TitleField list; names not
                    // listed are ignored.
                    int iC = DRP_GetCurrentCol( oi.Current.Name );
                    if( iC >= 0 )
                    {
                        DataCell cell = new DataCell(
                            GetAttributeValue( "Value" , oi.Current , "" ),
                            iC ,
                            iRow , 1 , 1 );
                        cell.cellType = CellType.Normal;
                        
                        Type st;
                        // Value and Format are read from the Value and Format attributes, which
                        // are case-sensitive.
                        cell.Tile = DRP_GetFormatString( GetAttributeValue( "Format" , oi.Current , "" ) , cell.Tile , out st , iC , IsTotal );
                        cell.SysType = st;
                        cell.Align = DRP_GetAlign( iC - iFixedCols );
                        
                        arrCols.Add( cell );
                        // Two children mapping to the same field make Hashtable.Add throw,
                        // aborting the draw.
                        htRow.Add( cell.Col , cell );
                    }
                }while( oi.Current.MoveToNext() );

                if( arrCols.Count > 0 )
                {
                    ReportRows.Add( arrCols );

                    // Fills every grid column that got no value with an empty cell, so each row
                    // covers the full width. In total rows, column 1 gets the total label unless a
                    // value already landed there.
                    for( int j = 0 ; j < grid.Columns.Count ; j++ )
                    {
                        if( htRow.Contains( j ) == false )
                        {
                            DataCell cell = new DataCell( "" , j , iRow , 1 , 1 );
                            if( 1 == j )
                            {
                                if( IsTotal )
                                {
                                    cell.Tile = "合计";
                                }
                            }
                            arrCols.Add( cell );
                            htRow.Add( j , cell );
                        }
                    }
                    if( printBuilder != null )
                    {
                        PrintingData.PrintingRow pPrintRow = new PrintingData.PrintingRow( PrintingData.PrintingRowType.Row );
                        // htRow now holds one cell per grid column, so this writes every data
                        // column's text in column order, skipping the leading fixed columns.
                        for( int k = iFixedCols; k < htRow.Count ; k ++ )
                        {
                            pPrintRow.AddCell( ( ( DataCell ) htRow[k] ).Tile );
                        }
                        printBuilder.AddRow( pPrintRow );
                    }

                    iRow ++;
                }
            }
        }

        /// <summary>
        /// Maps a field name to its grid column with an exact, case-sensitive match; the first
        /// match wins and an unknown name gives -1. Example: fields "Code,Name,Qty" and name Qty
        /// give index 2, so column 3.
        /// </summary>
        private int DRP_GetCurrentCol( string ColName )
        {
            int iCol = iFixedCols - 1;
            bool bCh = false;
            foreach( string s in DRP_Fields )
            {
                if ( s.Equals( ColName ) )
                {
                    bCh = true;
                    break;
                }
                iCol ++;
            }
            if ( bCh ) return iCol + iFixedCols;

            return -1;
        }

        /// <summary>
        /// Builds the first caption row. Runs of equal adjacent captions become one spanning
        /// header, and their Caption2 entries fill a second row beneath. Example: Caption "A,B,B,C"
        /// gives A at column 1, B spanning columns 2–3 with Caption2[1] and Caption2[2] under it,
        /// and C at column 4.
        /// </summary>
        private void DRP_BuildCaption( ref ArrayList ReportRows , ref int iRow , ref int iCol )
        {
            int iCurrentRow = iRow;
            int iCurrentCol = iCol;

            ArrayList arrRow1 = new ArrayList();
            ArrayList arrRow2 = new ArrayList();
            // Sized to the caption count and indexed by caption position, matching DrawCell's
            // vmList[Col - 1].
            vmList = new SourceGrid2.VisualModels.Common[DRP_Caption.Length];

            // Corner cell at row 0, column 0.
            DataCell oRowHeader = new DataCell( "" , 0 , 0 , 1 , 1 );
            oRowHeader.cellType = CellType.ColumnHeader;
            arrRow1.Add( oRowHeader );

            for( int i = 0 ; i < DRP_Caption.Length ; i ++ )
            {
                int iColSpan = DRP_GetCols( i );
                int iRowSpan = 1;

                DataCell oCell = new DataCell( DRP_Caption[i], iCurrentCol , iCurrentRow , iColSpan , iRowSpan );
                oCell.cellType=CellType.ColumnHeader;
                oCell.Align = ContentAlignment.MiddleCenter;
                arrRow1.Add( oCell );

                vmList[i] = new SourceGrid2.VisualModels.Common(true);
                vmList[i].TextAlignment = DRP_GetAlign( i );
                vmList[i].WordWrap = true;
                
                if( iColSpan > 1 )
                {
                    mMultiHeaderRow = true;
                    int iSubColIndex = iCurrentCol;

                    for ( int j = i ; j < i + iColSpan ; j ++ )
                    {
                        DataCell oSubCell = new DataCell( DRP_Caption2[j] , iSubColIndex , iCurrentRow + 1 , 1 , 1 );
                        oSubCell.cellType = CellType.ColumnHeader;
                        oSubCell.Align = ContentAlignment.MiddleCenter;
                        arrRow2.Add( oSubCell );
                        iSubColIndex ++;
                    }
                    // Skips the captions absorbed into the span so the next group starts after it.
                    i += iColSpan - 1;
                }
                
                iCurrentCol += iColSpan;


            }
            ReportRows.Add( arrRow1 );
            if ( arrRow2.Count > 0 ) ReportRows.Add( arrRow2 );

            if (printBuilder != null)
            {
                PrintingData.PrintingRow prow = new PrintingData.PrintingRow( PrintingData.PrintingRowType.Header );
                ArrayList arrHeader;
                // Printing uses the second caption row when any group was merged, otherwise the
                // first row.
                if ( arrRow2.Count > 0)
                    arrHeader = arrRow2;
                else
                    arrHeader = arrRow1;

                for( int j = iFixedCols ; j < arrHeader.Count ; j ++ )
                {
                    prow.AddCell( ( ( DataCell ) arrHeader[j] ).Tile );
                }
                printBuilder.AddRow( prow );
            }
            // Only one row is consumed here; DRP_BuildRow starts at the incremented iRow.
            iRow++;
        }

        /// <summary>
        /// Counts how many captions from iIdx onward repeat the same text, at least 1; e.g. for
        /// "A,B,B,C" index 1 gives 2.
        /// </summary>
        private int DRP_GetCols( int iIdx )
        {
            int iRet = 1;
            if ( DRP_Caption == null || iIdx >= DRP_Caption.Length ) return iRet;
            string s = DRP_Caption[iIdx];
            for ( int i = iIdx + 1 ; i < DRP_Caption.Length ; i ++ )
            {
                if( s.Equals( DRP_Caption[ i ] ) == false ) break;
                iRet ++ ;
            }
            return iRet;
        }


        private bool DRP_FormatReport( int Rows , int Cols )
        {
            bool iRet=false;

            // Caption2 must have exactly as many entries as Caption even when nothing merges, so
            // unmerged positions still need placeholder entries.
            if (DRP_Caption.Length <= 0 || DRP_Caption.Length != DRP_Caption2.Length)
                return iRet;

            if(Rows <= 0 || Cols <= 0) return iRet;
            rowsCount = Rows;
            colsCount = Cols;
            // One fixed caption row, plus the row-header column and LockColumns locked columns.
            ReDimGrid(1,1 + this.iLockedCols);

            iRet = true;
            return iRet;
        }
        #endregion

        /// <summary>
        /// A missing attribute reads as an empty string, which Convert.ToInt32 rejects, so missing
        /// and non-numeric values both return the default.
        /// </summary>
        private int GetAttributeValue( string AttrName , XPathNavigator oN , int iDefault )
        {
            if ( oN == null || AttrName == null || AttrName.Length <= 0 ) return iDefault;

            int iRet = iDefault;
            try
            {
                iRet = Convert.ToInt32( oN.GetAttribute( AttrName , "" ) );
            }
            catch
            {
            }
            return iRet;
        }
        /// <summary>
        /// Only text Convert.ToBoolean accepts (true/false, any case) changes the result;
        /// everything else returns the default.
        /// </summary>
        private bool GetAttributeValue( string AttrName , XPathNavigator oN , bool bDefault )
        {
            if ( oN == null || AttrName == null || AttrName.Length <= 0 ) return bDefault;

            bool iRet = bDefault;
            try
            {
                iRet = Convert.ToBoolean( oN.GetAttribute( AttrName , "" ) );
            }
            catch
            {
            }
            return iRet;
        }
        /// <summary>
        /// A missing attribute returns an empty string from GetAttribute, not sDefault; the default
        /// applies only for a null navigator or an empty name.
        /// </summary>
        private string GetAttributeValue( string AttrName , XPathNavigator oN , string sDefault  )
        {
            if ( oN == null || AttrName == null || AttrName.Length <= 0 ) return sDefault;
            
            string sRet = sDefault;
            try
            {
                sRet = oN.GetAttribute( AttrName , "" ) ;
            }
            catch
            {
            }
            return sRet;
        }


		#endregion
	//---------------------------------------

	//---------------------------------------
	#region 私有变量
		private SourceGrid2.Grid grid;

		/// <summary>
		/// Shared by both drawing paths; set by InitLayoutFile or by the XML-string overload.
		/// </summary>
		private XPathDocument xmlPathDoc = null;
		private int rowsCount;
		/// <summary>
		/// Next grid row for DrawRow, and the Row value GetDataCells stamps on layout cells.
		/// </summary>
		private int rowIndex;
        private int colsCount;
        private int colIndex;
        /// <summary>
        /// Count of leading non-data columns (the row header). A data column's grid index is its
        /// field index plus this value.
        /// </summary>
        private int iFixedCols = 1;
        /// <summary>
        /// One builder per ReportGrid, reused across draws; OpenData clears it each time.
        /// </summary>
        private PrintingData printBuilder;

        private SourceGrid2.VisualModels.Common[] vmList = null;
        private SourceGrid2.VisualModels.Header vmHeader = null;

        private int mPageCount;
        private int mPageIndex;


        private string layoutPath;

        private bool mMultiHeaderRow = false;

        private int iLockedCols = 0;
        private bool mAllowSort = true;

        /// <summary>
        /// Parallel comma lists from the root element's attributes, indexed by data-column
        /// position.
        /// </summary>
        private string[] DRP_Caption = null;
        private string[] DRP_Caption2 = null;
        private string[] DRP_Fields = null;
        private string[] DRP_Aligns = null;
        private string[] DRP_Widths = null;
        private Hashtable DRP_Formats = null;

	#endregion
	//---------------------------------------
	//---------------------------------------
	public class PrintingData
    {
        private const  string C_PRINT_Cell_Start = "<Cell>";
        private const  string C_PRINT_Cell_End = "</Cell>";
        private const  string C_PRINT_Row_Start = "<Row>";
        private const  string C_PRINT_Row_End = "</Row>";
        private const  string C_PRINT_Header_Start = "<Header>";
        private const  string C_PRINT_Header_End = "</Header>";
        /// <summary>
        /// Footer rows are written with Row tags, the same as data rows.
        /// </summary>
        public enum PrintingRowType
        {
            Header,
            Row,
            Footer
        }

        public class PrintingRow
        {
            private ArrayList oArrCells = null;
            private PrintingRowType _rowtype = PrintingRowType.Row;
            public PrintingRow( PrintingRowType rowtype )
            {
                oArrCells = new ArrayList();
                _rowtype = rowtype;
            }
            public PrintingRowType RowType
            {
                get{ return _rowtype; }
            }
            /// <summary>
            /// Values are written with an as-string cast, so non-string objects produce empty cell
            /// content.
            /// </summary>
            public void AddCell( object sValue )
            {
                if ( oArrCells != null )
                {
                    oArrCells.Add( sValue );
                }
            }

            public ArrayList GetCells()
            {
                return oArrCells;
            }

            public int Count
            {
                get{ return oArrCells.Count; }
            }
        }

        private StringBuilder _printdata;
        private string _colswidth;
        private string _colsalign;
        /// <summary>
        /// True while no Data element is open; AddRow ignores rows in that state.
        /// </summary>
        private bool bClosed = true;

        public PrintingData()
        {
            _printdata = new StringBuilder( );
        }

        /// <summary>
        /// Discards earlier content before opening a new Data element.
        /// </summary>
        public void OpenData()
        {
            if ( _printdata.Length > 0 )
            {
                _printdata.Remove(0, _printdata.Length );
            }
            if ( bClosed == true )
            {
                _printdata.Append( "<Data>" );
                bClosed = false;
            }
        }
        public void CloseData()
        {
            if( bClosed == false )
            {
                _printdata.Append( "</Data>" );
                bClosed = true;
            }
        }

        /// <summary>
        /// 列设置对齐方式
        /// </summary>
        /// <param name="ColsAlign"></param>
        public void SetColsAlign( string [] ColsAlign )
        {
            // Maps C to the center word and R to the right word; anything else maps to the left
            // word. The results are joined with commas; e.g. "L,r,C" gives three words in that
            // order. A null or empty array keeps the previous value.
            if ( ColsAlign == null || ColsAlign.Length <= 0 ) return;
            _colsalign = "";
            foreach( string s in ColsAlign )
            {
                switch( s.Trim().ToUpper() )
                {
                    case "C":
                    _colsalign += "中,";
                        break;
                    case "R":
                    _colsalign += "右,";
                        break;
                    default:
                    _colsalign += "左,";
                        break;
                }
            }
            if ( _colsalign.Length > 0 )
                _colsalign = _colsalign.Substring( 0 , _colsalign.Length - 1 );
        }

        /// <summary>
        /// Non-numeric widths are written as 0; e.g. "80,abc,120" becomes "80,0,120".
        /// </summary>
        public void SetColsWidth( string [] ColsWidth )
        {
            if( ColsWidth == null || ColsWidth.Length <= 0 ) return;

            _colswidth = "";
            int iWidth;
            foreach( string s in ColsWidth )
            {
                iWidth = 0;
                try
                {
                    iWidth = Convert.ToInt32(s);
                }
                catch
                {
                    iWidth = 0;
                }

                _colswidth += iWidth.ToString() + ",";
            }

            if( _colswidth.Length > 0 ) _colswidth = _colswidth.Substring( 0 , _colswidth.Length - 1 );

        }
        public string GetLayoutXml()
        {
            // Unset width or alignment lists concatenate as empty attribute values.
            return "<layout colswidth='" + _colswidth + "' colsalign='" + _colsalign + "'/>";
        }

        /// <summary>
        /// Closes an open Data element first, so later AddRow calls are ignored until OpenData runs
        /// again.
        /// </summary>
        public string GetXml()
        {
            if( _printdata == null || _printdata.Length <= 0 )
                return "";
            if( bClosed == false ) CloseData();
            return _printdata.ToString();
        }

        /// <summary>
        /// Rows are dropped when null, empty, or outside an open Data element.
        /// </summary>
        public void AddRow( PrintingRow oRow )
        {
            if ( oRow == null ) return ;
            if ( bClosed ) return;
            if ( _printdata == null ) return;
            if ( oRow.Count <= 0 ) return ;

            switch( oRow.RowType )
            {
                case PrintingRowType.Row:
                    _printdata.Append( C_PRINT_Row_Start );
                    break;
                case PrintingRowType.Header:
                    _printdata.Append( C_PRINT_Header_Start );
                    break;
                default:
                    _printdata.Append( C_PRINT_Row_Start );
                    break;
            }

            foreach( object value in oRow.GetCells() )
            {
                _printdata.Append( C_PRINT_Cell_Start );
                _printdata.Append( value as string );
                _printdata.Append( C_PRINT_Cell_End );
            }
            switch( oRow.RowType )
            {
                case PrintingRowType.Row:
                    _printdata.Append( C_PRINT_Row_End );
                    break;
                case PrintingRowType.Header:
                    _printdata.Append( C_PRINT_Header_End );
                    break;
                default:
                    _printdata.Append( C_PRINT_Row_End );
                    break;
            }
        }
    }
	//---------------------------------------
 }
}
