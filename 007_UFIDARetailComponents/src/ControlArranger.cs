/*
 * Positions child controls in a grid: AddItem groups ItemArranged entries into lists by their
 * 1-based _irow, then DoArrange gives every entry of a list the same Left and sets its Top from
 * _icol, moving right by the widest single-span entry plus _icolspace for each list.
 */
using System;
using System.Windows.Forms;
using System.Collections;

namespace UFIDA.Retail.Components
{
   
    internal class ControlArranger {
     private int _OrgX;
     private int _OrgY;
      private Control _parent;
     private  ArrayList _rows;
     private  int _icolspace =20;
     private int _irowspace =4;
     
     
     /// <summary>
     /// 安排组件控件间距的方法
     /// </summary>
     /// <param name="oParent">父控件</param>
     /// <param name="OrgX">起始位置</param>
     /// <param name="OrgY">起始位置</param>
     public  ControlArranger(Control oParent,int OrgX,int OrgY){
      _OrgX =OrgX;
      _OrgY =OrgY;
      _parent =oParent;
      _rows =new ArrayList();
     
     }
     /// <summary>
     /// 针对每个控件进行设置
     /// </summary>
     /// <param name="oitem"></param>
     public  void AddItem(ItemArranged oitem){
      if (oitem._irow <0)
       return;
      // A new list is appended when _irow exceeds the current count; otherwise the entry joins the
      // existing list at index _irow - 1.
      if (_rows.Count<oitem._irow){
       ArrayList al =new ArrayList();
       al.Add(oitem);
       _rows.Add(al);
      }
      else 
      {
       ArrayList al =_rows[oitem._irow -1] as ArrayList;
       al.Add(oitem);
      
      }
     
     }
     /// <summary>
     /// 控件数组进行迭代
     /// </summary>
     public  void DoArrange()
     {
      if (_parent == null) return;

      int Left=this._icolspace;
      int w0=0;
      foreach( object oitem in _rows){
       ArrayList al=oitem as ArrayList;
       int widthMax=0;
       foreach (object objitem in al)
       {
        ItemArranged ci =(ItemArranged)objitem;
        ci._control.Left=Left;
        if (ci._icolspan <=1)
        {
         widthMax =ci._iwidth >widthMax?ci._iwidth :widthMax;
         if (w0 <=0  )
          w0=ci._control.Width;  
        }        
        else{
         // A spanning entry takes the width of the first single-span control. With w0 = 100 and
         // _icolspace 20, a span of 2 gives 2 * 120 - 20 = 220.
         if (w0>0)
          ci._control.Width=ci._icolspan*(w0+this._icolspace)- this._icolspace;
        }
        ci._control.Top= (ci._icol -1)*(ci._iheight+this._irowspace)+8 ;        
       }   
       Left = Left+ widthMax+this._icolspace;
      }
     }
    }
}
