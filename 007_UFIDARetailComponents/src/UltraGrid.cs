/*
 * Holds grid field definitions in an ArrayList, along with a table name and key names, and looks
 * fields up by mapping name with case ignored. ValueControls keeps a list of controls and a
 * forward-only cursor: call MoveFirst, then MoveNext until it returns false, reading
 * CurrentControl after each step.
 */
using System;
using System.Collections;
using System.Windows.Forms;

using Infragistics.Excel;
using Infragistics.Win.UltraWinGrid;
using Infragistics.Win.UltraWinGrid.ExcelExport;
using Infragistics.Win.UltraWinToolTip;
using UFIDA.U8.Portal.Controls;

namespace UFIDA.Retail.Components
{
	#region UltraGridFieldCollection

	[Serializable]
	public class UltraGridFieldCollection : ArrayList
	{
		string tableName;
		string foreignKey ;
		string strPrimaryKey;
	
		public string TableName
		{
			set
			{
				this.tableName = value;
			}
			
			get
			{
				return this.tableName;
			}
		}
		
		public string ForeignKey
		{
			get
			{
				return foreignKey;
			}
			set
			{
				foreignKey = value;
			}
		}
		public string PrimaryKey
		{
			get
			{
				return this.strPrimaryKey;
			}
			set
			{
				strPrimaryKey = value;
			}
		}
		public UltraGridFieldCollection() : base()
		{
			
		}
		public override object this[int index]
		{
			get
			{
				// Reading casts to UltraGridField, so any other element stored through the setter
				// throws InvalidCastException on read.
				return (UltraGridField)base[index];
			}
			set
			{
				base[index] = value;
			}
		}
		
		public UltraGridField this[string mappingName]
		{
			get
			{
				// Compares lower-cased names and returns the first match, or null if none.
				foreach(UltraGridField field in this)
				{
					if(field.MappingName.ToLower() == mappingName.ToLower())
					{
						return field;
					}
				}
				return null;
			}
		}
		
		public int IndexOfByMappingName(string mappingName)
		{
			for(int i=0; i<this.Count; i++)
			{
				if(((UltraGridField)this[i]).MappingName.ToLower() == mappingName.ToLower())
				{
					return i;
				}
			}
			return -1;
		}
		
		/// <summary>
		/// Removes only the first field that matches the name, and does nothing when none does.
		/// </summary>
		public void RemoveByName(string columnName)
		{
			UltraGridField field =this[columnName];
			if (field != null)
			{
				this.Remove(field);
			}
		}

		internal void HideByName(string columnName)
		{
			UltraGridField field = this[columnName];
			if (field != null)
			{
				field.Hidden = true;
			}
		}
	}

	#endregion

	#region ValueControls

	public class ValueControls
	{
		System.Windows.Forms.Control _current;
		System.Collections.ArrayList _arr;
		int _index;
		public ValueControls() 
		{
			this._arr = new System.Collections.ArrayList();
			this._current = null;
			this._index = -1;
		}
		public System.Collections.ArrayList ControlsList
		{
			get{return _arr;}
		}
		public void AddControl(System.Windows.Forms.Control oCtrl)
		{
			_arr.Add(oCtrl);
		}
		public System.Windows.Forms.Control CurrentControl
		{
			get {return _current;}
		}
		public bool MoveFirst()
		{
			// Moves back before the first control. CurrentControl keeps its old value until
			// MoveNext runs.
			this._index = -1;
			return true;
		}
		public bool MoveNext()
		{
			// With 2 controls the index goes from -1 to 0 to 1, and the third call returns false.
			// An empty list returns false at once.
			if ( this._index < (this._arr.Count - 1) && this._arr.Count>0)
			{
				this._index++;
				_current = _arr[_index] as System.Windows.Forms.Control;
				return true;
			}
			return false;
		}
	}

	#endregion
}
