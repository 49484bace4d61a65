/*
 * Holds a list of images as configuration on top of what UCBaseConfig carries; the list starts
 * empty and can be replaced as a whole.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Design;
using System.ComponentModel;

namespace UFIDA.Retail.DualView
{
    [Serializable]
    internal class UCImageConfig : UCBaseConfig
    {
        private List<Image> imageList = new List<Image>();
        /// <summary>
        /// Hidden from data binding, the property grid and designer code serialization, so the list
        /// can only be filled from code.
        /// </summary>
        [Bindable(false)]
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public List<Image> ImageList
        {
            get
            {
                return imageList;
            }
            set
            {
                imageList = value;
            }
        }
    }
}
