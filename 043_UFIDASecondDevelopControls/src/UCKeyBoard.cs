/*
 * On-screen keyboard control with 36 keys (digits 0–9 and letters A–Z), a case toggle and a
 * backspace key. Every key writes into whatever Control is assigned to parentControl. Letter keys
 * and digit keys share one click handler, which reads the character from the button's Name rather
 * than its Text. The toggle flips _bCaption, which that handler reads to pick upper or lower case.
 * Until parentControl is set, key and backspace clicks do nothing.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

namespace UFIDA.SecondDevelop.Controls
{
	public  class UCKeyBoard : System.Windows.Forms.UserControl
	{
		#region
		private System.Windows.Forms.Button btnCaption;
		private System.Windows.Forms.Button btnBackSpace;
		private System.Windows.Forms.Button btnKeyM;
		private System.Windows.Forms.Button btnKeyN;
		private System.Windows.Forms.Button btnKeyB;
		private System.Windows.Forms.Button btnKeyV;
		private System.Windows.Forms.Button btnKeyC;
		private System.Windows.Forms.Button btnKeyX;
		private System.Windows.Forms.Button btnKeyZ;
		private System.Windows.Forms.Button btnKeyL;
		private System.Windows.Forms.Button btnKeyK;
		private System.Windows.Forms.Button btnKeyJ;
		private System.Windows.Forms.Button btnKeyH;
		private System.Windows.Forms.Button btnKeyG;
		private System.Windows.Forms.Button btnKeyF;
		private System.Windows.Forms.Button btnKeyD;
		private System.Windows.Forms.Button btnKeyS;
		private System.Windows.Forms.Button btnKeyA;
		private System.Windows.Forms.Button btnKeyP;
		private System.Windows.Forms.Button btnKeyO;
		private System.Windows.Forms.Button btnKeyI;
		private System.Windows.Forms.Button btnKeyU;
		private System.Windows.Forms.Button btnKeyY;
		private System.Windows.Forms.Button btnKeyT;
		private System.Windows.Forms.Button btnKeyR;
		private System.Windows.Forms.Button btnKeyE;
		private System.Windows.Forms.Button btnKeyW;
		private System.Windows.Forms.Button btnKeyQ;
		private System.Windows.Forms.Button btnKey0;
		private System.Windows.Forms.Button btnKey9;
		private System.Windows.Forms.Button btnKey8;
		private System.Windows.Forms.Button btnKey7;
		private System.Windows.Forms.Button btnKey6;
		private System.Windows.Forms.Button btnKey5;
		private System.Windows.Forms.Button btnKey4;
		private System.Windows.Forms.Button btnKey3;
		private System.Windows.Forms.Button btnKey2;
		private System.Windows.Forms.Button btnKey1; 
		#endregion
		/// <summary>
		/// 防止在编辑器中工作时资源泄漏。
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing && components != null )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// 此方法为重画界面初始化所需的组件设计器,不要修改编辑器中的
		/// 内容。
		/// </summary>
		private void InitializeComponent()
		{
			this.btnCaption = new System.Windows.Forms.Button();
			this.btnBackSpace = new System.Windows.Forms.Button();
			this.btnKeyM = new System.Windows.Forms.Button();
			this.btnKeyN = new System.Windows.Forms.Button();
			this.btnKeyB = new System.Windows.Forms.Button();
			this.btnKeyV = new System.Windows.Forms.Button();
			this.btnKeyC = new System.Windows.Forms.Button();
			this.btnKeyX = new System.Windows.Forms.Button();
			this.btnKeyZ = new System.Windows.Forms.Button();
			this.btnKeyL = new System.Windows.Forms.Button();
			this.btnKeyK = new System.Windows.Forms.Button();
			this.btnKeyJ = new System.Windows.Forms.Button();
			this.btnKeyH = new System.Windows.Forms.Button();
			this.btnKeyG = new System.Windows.Forms.Button();
			this.btnKeyF = new System.Windows.Forms.Button();
			this.btnKeyD = new System.Windows.Forms.Button();
			this.btnKeyS = new System.Windows.Forms.Button();
			this.btnKeyA = new System.Windows.Forms.Button();
			this.btnKeyP = new System.Windows.Forms.Button();
			this.btnKeyO = new System.Windows.Forms.Button();
			this.btnKeyI = new System.Windows.Forms.Button();
			this.btnKeyU = new System.Windows.Forms.Button();
			this.btnKeyY = new System.Windows.Forms.Button();
			this.btnKeyT = new System.Windows.Forms.Button();
			this.btnKeyR = new System.Windows.Forms.Button();
			this.btnKeyE = new System.Windows.Forms.Button();
			this.btnKeyW = new System.Windows.Forms.Button();
			this.btnKeyQ = new System.Windows.Forms.Button();
			this.btnKey0 = new System.Windows.Forms.Button();
			this.btnKey9 = new System.Windows.Forms.Button();
			this.btnKey8 = new System.Windows.Forms.Button();
			this.btnKey7 = new System.Windows.Forms.Button();
			this.btnKey6 = new System.Windows.Forms.Button();
			this.btnKey5 = new System.Windows.Forms.Button();
			this.btnKey4 = new System.Windows.Forms.Button();
			this.btnKey3 = new System.Windows.Forms.Button();
			this.btnKey2 = new System.Windows.Forms.Button();
			this.btnKey1 = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// btnCaption
			// 
			this.btnCaption.Location = new System.Drawing.Point(1, 100);
			this.btnCaption.Name = "btnCaption";
			this.btnCaption.Size = new System.Drawing.Size(71, 29);
			this.btnCaption.TabIndex = 96;
			this.btnCaption.Text = "大写";
			this.btnCaption.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnCaption.UseVisualStyleBackColor = true;
			this.btnCaption.Click += new System.EventHandler(this.btnCaption_Click);
			// 
			// btnBackSpace
			// 
			this.btnBackSpace.Location = new System.Drawing.Point(376, 100);
			this.btnBackSpace.Name = "btnBackSpace";
			this.btnBackSpace.Size = new System.Drawing.Size(78, 29);
			this.btnBackSpace.TabIndex = 95;
			this.btnBackSpace.Text = "退格";
			this.btnBackSpace.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnBackSpace.UseVisualStyleBackColor = true;
			this.btnBackSpace.Click += new System.EventHandler(this.btnBackSpace_Click);
			// 
			// btnKeyM
			// 
			this.btnKeyM.Location = new System.Drawing.Point(333, 100);
			this.btnKeyM.Name = "btnKeyM";
			this.btnKeyM.Size = new System.Drawing.Size(37, 29);
			this.btnKeyM.TabIndex = 94;
			this.btnKeyM.Text = "M";
			this.btnKeyM.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyM.UseVisualStyleBackColor = true;
			this.btnKeyM.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyN
			// 
			this.btnKeyN.Location = new System.Drawing.Point(290, 100);
			this.btnKeyN.Name = "btnKeyN";
			this.btnKeyN.Size = new System.Drawing.Size(37, 29);
			this.btnKeyN.TabIndex = 93;
			this.btnKeyN.Text = "N";
			this.btnKeyN.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyN.UseVisualStyleBackColor = true;
			this.btnKeyN.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyB
			// 
			this.btnKeyB.Location = new System.Drawing.Point(247, 100);
			this.btnKeyB.Name = "btnKeyB";
			this.btnKeyB.Size = new System.Drawing.Size(37, 29);
			this.btnKeyB.TabIndex = 92;
			this.btnKeyB.Text = "B";
			this.btnKeyB.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyB.UseVisualStyleBackColor = true;
			this.btnKeyB.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyV
			// 
			this.btnKeyV.Location = new System.Drawing.Point(204, 100);
			this.btnKeyV.Name = "btnKeyV";
			this.btnKeyV.Size = new System.Drawing.Size(37, 29);
			this.btnKeyV.TabIndex = 91;
			this.btnKeyV.Text = "V";
			this.btnKeyV.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyV.UseVisualStyleBackColor = true;
			this.btnKeyV.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyC
			// 
			this.btnKeyC.Location = new System.Drawing.Point(161, 100);
			this.btnKeyC.Name = "btnKeyC";
			this.btnKeyC.Size = new System.Drawing.Size(37, 29);
			this.btnKeyC.TabIndex = 90;
			this.btnKeyC.Text = "C";
			this.btnKeyC.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyC.UseVisualStyleBackColor = true;
			this.btnKeyC.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyX
			// 
			this.btnKeyX.Location = new System.Drawing.Point(118, 100);
			this.btnKeyX.Name = "btnKeyX";
			this.btnKeyX.Size = new System.Drawing.Size(37, 29);
			this.btnKeyX.TabIndex = 89;
			this.btnKeyX.Text = "X";
			this.btnKeyX.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyX.UseVisualStyleBackColor = true;
			this.btnKeyX.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyZ
			// 
			this.btnKeyZ.Location = new System.Drawing.Point(75, 100);
			this.btnKeyZ.Name = "btnKeyZ";
			this.btnKeyZ.Size = new System.Drawing.Size(37, 29);
			this.btnKeyZ.TabIndex = 88;
			this.btnKeyZ.Text = "Z";
			this.btnKeyZ.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyZ.UseVisualStyleBackColor = true;
			this.btnKeyZ.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyL
			// 
			this.btnKeyL.Location = new System.Drawing.Point(396, 67);
			this.btnKeyL.Name = "btnKeyL";
			this.btnKeyL.Size = new System.Drawing.Size(37, 29);
			this.btnKeyL.TabIndex = 87;
			this.btnKeyL.Text = "L";
			this.btnKeyL.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyL.UseVisualStyleBackColor = true;
			this.btnKeyL.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyK
			// 
			this.btnKeyK.Location = new System.Drawing.Point(353, 67);
			this.btnKeyK.Name = "btnKeyK";
			this.btnKeyK.Size = new System.Drawing.Size(37, 29);
			this.btnKeyK.TabIndex = 86;
			this.btnKeyK.Text = "K";
			this.btnKeyK.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyK.UseVisualStyleBackColor = true;
			this.btnKeyK.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyJ
			// 
			this.btnKeyJ.Location = new System.Drawing.Point(310, 67);
			this.btnKeyJ.Name = "btnKeyJ";
			this.btnKeyJ.Size = new System.Drawing.Size(37, 29);
			this.btnKeyJ.TabIndex = 85;
			this.btnKeyJ.Text = "J";
			this.btnKeyJ.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyJ.UseVisualStyleBackColor = true;
			this.btnKeyJ.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyH
			// 
			this.btnKeyH.Location = new System.Drawing.Point(267, 67);
			this.btnKeyH.Name = "btnKeyH";
			this.btnKeyH.Size = new System.Drawing.Size(37, 29);
			this.btnKeyH.TabIndex = 84;
			this.btnKeyH.Text = "H";
			this.btnKeyH.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyH.UseVisualStyleBackColor = true;
			this.btnKeyH.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyG
			// 
			this.btnKeyG.Location = new System.Drawing.Point(224, 67);
			this.btnKeyG.Name = "btnKeyG";
			this.btnKeyG.Size = new System.Drawing.Size(37, 29);
			this.btnKeyG.TabIndex = 83;
			this.btnKeyG.Text = "G";
			this.btnKeyG.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyG.UseVisualStyleBackColor = true;
			this.btnKeyG.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyF
			// 
			this.btnKeyF.Location = new System.Drawing.Point(181, 67);
			this.btnKeyF.Name = "btnKeyF";
			this.btnKeyF.Size = new System.Drawing.Size(37, 29);
			this.btnKeyF.TabIndex = 82;
			this.btnKeyF.Text = "F";
			this.btnKeyF.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyF.UseVisualStyleBackColor = true;
			this.btnKeyF.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyD
			// 
			this.btnKeyD.Location = new System.Drawing.Point(138, 67);
			this.btnKeyD.Name = "btnKeyD";
			this.btnKeyD.Size = new System.Drawing.Size(37, 29);
			this.btnKeyD.TabIndex = 81;
			this.btnKeyD.Text = "D";
			this.btnKeyD.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyD.UseVisualStyleBackColor = true;
			this.btnKeyD.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyS
			// 
			this.btnKeyS.Location = new System.Drawing.Point(95, 67);
			this.btnKeyS.Name = "btnKeyS";
			this.btnKeyS.Size = new System.Drawing.Size(37, 29);
			this.btnKeyS.TabIndex = 80;
			this.btnKeyS.Text = "S";
			this.btnKeyS.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyS.UseVisualStyleBackColor = true;
			this.btnKeyS.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyA
			// 
			this.btnKeyA.Location = new System.Drawing.Point(52, 67);
			this.btnKeyA.Name = "btnKeyA";
			this.btnKeyA.Size = new System.Drawing.Size(37, 29);
			this.btnKeyA.TabIndex = 79;
			this.btnKeyA.Text = "A";
			this.btnKeyA.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyA.UseVisualStyleBackColor = true;
			this.btnKeyA.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyP
			// 
			this.btnKeyP.Location = new System.Drawing.Point(414, 36);
			this.btnKeyP.Name = "btnKeyP";
			this.btnKeyP.Size = new System.Drawing.Size(37, 29);
			this.btnKeyP.TabIndex = 78;
			this.btnKeyP.Text = "P";
			this.btnKeyP.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyP.UseVisualStyleBackColor = true;
			this.btnKeyP.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyO
			// 
			this.btnKeyO.Location = new System.Drawing.Point(371, 36);
			this.btnKeyO.Name = "btnKeyO";
			this.btnKeyO.Size = new System.Drawing.Size(37, 29);
			this.btnKeyO.TabIndex = 77;
			this.btnKeyO.Text = "O";
			this.btnKeyO.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyO.UseVisualStyleBackColor = true;
			this.btnKeyO.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyI
			// 
			this.btnKeyI.Location = new System.Drawing.Point(328, 36);
			this.btnKeyI.Name = "btnKeyI";
			this.btnKeyI.Size = new System.Drawing.Size(37, 29);
			this.btnKeyI.TabIndex = 76;
			this.btnKeyI.Text = "I";
			this.btnKeyI.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyI.UseVisualStyleBackColor = true;
			this.btnKeyI.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyU
			// 
			this.btnKeyU.Location = new System.Drawing.Point(285, 36);
			this.btnKeyU.Name = "btnKeyU";
			this.btnKeyU.Size = new System.Drawing.Size(37, 29);
			this.btnKeyU.TabIndex = 75;
			this.btnKeyU.Text = "U";
			this.btnKeyU.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyU.UseVisualStyleBackColor = true;
			this.btnKeyU.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyY
			// 
			this.btnKeyY.Location = new System.Drawing.Point(242, 36);
			this.btnKeyY.Name = "btnKeyY";
			this.btnKeyY.Size = new System.Drawing.Size(37, 29);
			this.btnKeyY.TabIndex = 74;
			this.btnKeyY.Text = "Y";
			this.btnKeyY.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyY.UseVisualStyleBackColor = true;
			this.btnKeyY.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyT
			// 
			this.btnKeyT.Location = new System.Drawing.Point(199, 36);
			this.btnKeyT.Name = "btnKeyT";
			this.btnKeyT.Size = new System.Drawing.Size(37, 29);
			this.btnKeyT.TabIndex = 73;
			this.btnKeyT.Text = "T";
			this.btnKeyT.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyT.UseVisualStyleBackColor = true;
			this.btnKeyT.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyR
			// 
			this.btnKeyR.Location = new System.Drawing.Point(156, 36);
			this.btnKeyR.Name = "btnKeyR";
			this.btnKeyR.Size = new System.Drawing.Size(37, 29);
			this.btnKeyR.TabIndex = 72;
			this.btnKeyR.Text = "R";
			this.btnKeyR.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyR.UseVisualStyleBackColor = true;
			this.btnKeyR.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyE
			// 
			this.btnKeyE.Location = new System.Drawing.Point(113, 36);
			this.btnKeyE.Name = "btnKeyE";
			this.btnKeyE.Size = new System.Drawing.Size(37, 29);
			this.btnKeyE.TabIndex = 71;
			this.btnKeyE.Text = "E";
			this.btnKeyE.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyE.UseVisualStyleBackColor = true;
			this.btnKeyE.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyW
			// 
			this.btnKeyW.Location = new System.Drawing.Point(70, 36);
			this.btnKeyW.Name = "btnKeyW";
			this.btnKeyW.Size = new System.Drawing.Size(37, 29);
			this.btnKeyW.TabIndex = 70;
			this.btnKeyW.Text = "W";
			this.btnKeyW.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyW.UseVisualStyleBackColor = true;
			this.btnKeyW.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKeyQ
			// 
			this.btnKeyQ.Location = new System.Drawing.Point(27, 36);
			this.btnKeyQ.Name = "btnKeyQ";
			this.btnKeyQ.Size = new System.Drawing.Size(37, 29);
			this.btnKeyQ.TabIndex = 69;
			this.btnKeyQ.Text = "Q";
			this.btnKeyQ.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKeyQ.UseVisualStyleBackColor = true;
			this.btnKeyQ.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey0
			// 
			this.btnKey0.Location = new System.Drawing.Point(391, 5);
			this.btnKey0.Name = "btnKey0";
			this.btnKey0.Size = new System.Drawing.Size(37, 29);
			this.btnKey0.TabIndex = 68;
			this.btnKey0.Text = "0";
			this.btnKey0.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey0.UseVisualStyleBackColor = true;
			this.btnKey0.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey9
			// 
			this.btnKey9.Location = new System.Drawing.Point(348, 5);
			this.btnKey9.Name = "btnKey9";
			this.btnKey9.Size = new System.Drawing.Size(37, 29);
			this.btnKey9.TabIndex = 67;
			this.btnKey9.Text = "9";
			this.btnKey9.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey9.UseVisualStyleBackColor = true;
			this.btnKey9.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey8
			// 
			this.btnKey8.Location = new System.Drawing.Point(305, 5);
			this.btnKey8.Name = "btnKey8";
			this.btnKey8.Size = new System.Drawing.Size(37, 29);
			this.btnKey8.TabIndex = 66;
			this.btnKey8.Text = "8";
			this.btnKey8.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey8.UseVisualStyleBackColor = true;
			this.btnKey8.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey7
			// 
			this.btnKey7.Location = new System.Drawing.Point(262, 5);
			this.btnKey7.Name = "btnKey7";
			this.btnKey7.Size = new System.Drawing.Size(37, 29);
			this.btnKey7.TabIndex = 65;
			this.btnKey7.Text = "7";
			this.btnKey7.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey7.UseVisualStyleBackColor = true;
			this.btnKey7.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey6
			// 
			this.btnKey6.Location = new System.Drawing.Point(219, 5);
			this.btnKey6.Name = "btnKey6";
			this.btnKey6.Size = new System.Drawing.Size(37, 29);
			this.btnKey6.TabIndex = 64;
			this.btnKey6.Text = "6";
			this.btnKey6.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey6.UseVisualStyleBackColor = true;
			this.btnKey6.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey5
			// 
			this.btnKey5.Location = new System.Drawing.Point(176, 5);
			this.btnKey5.Name = "btnKey5";
			this.btnKey5.Size = new System.Drawing.Size(37, 29);
			this.btnKey5.TabIndex = 63;
			this.btnKey5.Text = "5";
			this.btnKey5.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey5.UseVisualStyleBackColor = true;
			this.btnKey5.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey4
			// 
			this.btnKey4.Location = new System.Drawing.Point(133, 5);
			this.btnKey4.Name = "btnKey4";
			this.btnKey4.Size = new System.Drawing.Size(37, 29);
			this.btnKey4.TabIndex = 62;
			this.btnKey4.Text = "4";
			this.btnKey4.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey4.UseVisualStyleBackColor = true;
			this.btnKey4.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey3
			// 
			this.btnKey3.Location = new System.Drawing.Point(90, 5);
			this.btnKey3.Name = "btnKey3";
			this.btnKey3.Size = new System.Drawing.Size(37, 29);
			this.btnKey3.TabIndex = 61;
			this.btnKey3.Text = "3";
			this.btnKey3.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey3.UseVisualStyleBackColor = true;
			this.btnKey3.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey2
			// 
			this.btnKey2.Location = new System.Drawing.Point(47, 5);
			this.btnKey2.Name = "btnKey2";
			this.btnKey2.Size = new System.Drawing.Size(37, 29);
			this.btnKey2.TabIndex = 60;
			this.btnKey2.Text = "2";
			this.btnKey2.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey2.UseVisualStyleBackColor = true;
			this.btnKey2.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// btnKey1
			// 
			this.btnKey1.Location = new System.Drawing.Point(4, 5);
			this.btnKey1.Name = "btnKey1";
			this.btnKey1.Size = new System.Drawing.Size(37, 29);
			this.btnKey1.TabIndex = 59;
			this.btnKey1.Text = "1";
			this.btnKey1.TextAlign = System.Drawing.ContentAlignment.TopLeft;
			this.btnKey1.UseVisualStyleBackColor = true;
			this.btnKey1.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// UCKeyBoard
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.btnCaption);
			this.Controls.Add(this.btnBackSpace);
			this.Controls.Add(this.btnKeyM);
			this.Controls.Add(this.btnKeyN);
			this.Controls.Add(this.btnKeyB);
			this.Controls.Add(this.btnKeyV);
			this.Controls.Add(this.btnKeyC);
			this.Controls.Add(this.btnKeyX);
			this.Controls.Add(this.btnKeyZ);
			this.Controls.Add(this.btnKeyL);
			this.Controls.Add(this.btnKeyK);
			this.Controls.Add(this.btnKeyJ);
			this.Controls.Add(this.btnKeyH);
			this.Controls.Add(this.btnKeyG);
			this.Controls.Add(this.btnKeyF);
			this.Controls.Add(this.btnKeyD);
			this.Controls.Add(this.btnKeyS);
			this.Controls.Add(this.btnKeyA);
			this.Controls.Add(this.btnKeyP);
			this.Controls.Add(this.btnKeyO);
			this.Controls.Add(this.btnKeyI);
			this.Controls.Add(this.btnKeyU);
			this.Controls.Add(this.btnKeyY);
			this.Controls.Add(this.btnKeyT);
			this.Controls.Add(this.btnKeyR);
			this.Controls.Add(this.btnKeyE);
			this.Controls.Add(this.btnKeyW);
			this.Controls.Add(this.btnKeyQ);
			this.Controls.Add(this.btnKey0);
			this.Controls.Add(this.btnKey9);
			this.Controls.Add(this.btnKey8);
			this.Controls.Add(this.btnKey7);
			this.Controls.Add(this.btnKey6);
			this.Controls.Add(this.btnKey5);
			this.Controls.Add(this.btnKey4);
			this.Controls.Add(this.btnKey3);
			this.Controls.Add(this.btnKey2);
			this.Controls.Add(this.btnKey1);
			this.Name = "UCKeyBoard";
			this.Size = new System.Drawing.Size(457, 132);
			this.ResumeLayout(false);

		}
		
		#region
		//窗体控件缩进时影响闪屏现象
		public UCKeyBoard()
        {
            InitializeComponent();
            // The control is double-buffered and paints itself in WM_PAINT. UpdateStyles applies
            // these SetStyle changes after the buttons exist.
            DoubleBuffered = true;
            SetStyle(ControlStyles.UserPaint, true);
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            UpdateStyles();
        } 
		#endregion

		/// <summary>
		/// 必需的设计器变量。
		/// </summary>
		private System.ComponentModel.IContainer components = null;
	

		#region


		/// <summary>
		/// Defaults to false, so letters are lowercase until the toggle is first clicked.
		/// </summary>
		private bool _bCaption;

		/// <summary>
		/// 标识的父控件,按钮键盘输入写入的文本框
		/// </summary>
		public Control parentControl;

		#region 按键
		private void btnKey_Click(object sender, EventArgs e)
		{
			if(parentControl==null){return;}

			Button btn=sender as Button;
			// Substring(6) drops the six-character "btnKey" prefix. For example, "btnKeyQ" gives
			// "Q", which becomes "q" while _bCaption is false. Renaming a key button changes what
			// it types. Digits are unaffected by the case conversion.
			string strKey=_bCaption?btn.Name.Substring(6).ToUpper(): btn.Name.Substring(6).ToLower();

			// Assigning Text replaces the whole string, so the character is always appended at the
			// end, whatever the caret position.
			parentControl.Text+=strKey;
		}

		private void btnCaption_Click(object sender, EventArgs e)
		{
			// The label and the flag flip together in one click, so they stay in step. At start
			// the flag is false and the label reads 大写.
			btnCaption.Text=btnCaption.Text=="大写"?"小写":"大写";
			_bCaption=!_bCaption;
		}

		private void btnBackSpace_Click(object sender, EventArgs e)
		{
			if(parentControl==null){return;}

			//退格功能
			string strText=parentControl.Text;
			// Guards against Substring(0, -1) when the target text is empty.
			if(strText.Length>0)
			{
				parentControl.Text=strText.Substring(0,strText.Length-1);
			}
		}
		#endregion
		#endregion
	}
}
