/*
 * Declares kernel32 entry points and constants for reading a named shared memory block, for file
 * access and for the system directory, and builds two helpers on them. ReadMonitor opens the
 * mapping named by STR_FILENAME read-only and maps a view. It treats the first 4 bytes as a byte
 * count followed by that many bytes of UTF-16 text. It then looks up the number stored for a model
 * name in that text. GetSystemPath asks Windows for the system directory and trims the zero
 * padding.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License
{
	// 定义API函数声明和Win32API相关的常量
	internal static class modAPI
	{
		//===================================================================================
		//以下为内部共享内存操作需要用到的Win32API的声明
		//===================================================================================

		//内存映射属性
		public const short ERROR_ALREADY_EXISTS = 183;
		public const short ERROR_BAD_ARGUMENTS = 160;
		public const short ERROR_INVALID_DATA = 13;
		/// <summary>
		/// PAGE_* values are page protection flags for CreateFileMapping. FILE_MAP_* values are
		/// view access flags for OpenFileMapping and MapViewOfFile.
		/// </summary>
		public const short PAGE_NOACCESS = 1;
		public const short PAGE_READONLY = 2;
		public const short PAGE_READWRITE = 4;
		public const short PAGE_WRITECOPY = 8;
		public const short FILE_MAP_COPY = 1;
		public const short FILE_MAP_WRITE = 2;
		public const short FILE_MAP_READ = 4;
		//定义共享内存空间
		public const string STR_FILENAME = "U8DRP";
		//定义共享内存数据缓冲区长度
		public const int LNG_DATASIZE = 65535;
		//文件打开属性
		public const short FILE_ATTRIBUTE_NORMAL = 128;
		/// <summary>
		/// This is the Win32 0x80000000 read access bit, written as a signed int because these
		/// declarations pass flags and handles as int.
		/// </summary>
		public const int GENERIC_READ = -2147483648;
		public const short OPEN_EXISTING = 3;
		public const short FILE_SHARE_READ = 1;

		//返回值：文件映射对象的句柄
		//hFile:要映射的句柄
		//文件创建属性
		//文件的保护状态(PAGE_*)
		//文件映射对象的大小，高
		//文件映射对象的大小，低
		//系统内存映射文件名
		//注：调用组件必须能有写共享内存的权限
		[DllImport("kernel32", EntryPoint = "CreateFileMappingA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int CreateFileMapping(int hFile, int lpFileMappigAttributes, int flProtect, int dwMaximumSizeHigh, int dwMaximumSizeLow, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpName);

		//以只读或读写位置打开文件映射
		[DllImport("kernel32", EntryPoint = "OpenFileMappingA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int OpenFileMapping(int dwDesiredAccess, int bInheritHandle, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpName);

		//关闭映射
		[DllImport("kernel32", EntryPoint = "CloseHandle", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int CloseHandle(int hObject);

		//返回值：映射到进程的数据开始位置
		//hFileMappingObject：调用CloseMapping 或 CreateFileMapping 时返回的句柄
		//dwDesiredAccess：映射视窗访问方式（READ,WRITE,COPY...）
		//dwFileOffsetHigh：映射池的起始位置（高）,一般为0
		//dwFileOffsetLow：映射池的起始位置（低）,一般为0（具体映射什么位置，视被映射的数据格式定义）
		//dwNumberOfBytesToMap:映射池的大小，通常与映射的文件相同，定为0
		[DllImport("kernel32", EntryPoint = "MapViewOfFile", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int MapViewOfFile(int hFileMappingObject, int dwDesiredAccess, int dwFileOffsetHigh, int dwFileOffsetLow, int dwNumberOfBytesToMap);

		//注销视窗
		[DllImport("kernel32", EntryPoint = "UnmapViewOfFile", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int UnmapViewOfFile(ref object lpBaseAddress);

		//移动内存
		[DllImport("kernel32", EntryPoint = "RtlMoveMemory", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern void CopyMemory(ref object Destination, ref object Source, int length);

		//===================================================================================
		//以下为文件操作需要用到的Win32API的声明
		//===================================================================================

		//从文件系统中删除文件
		[DllImport("kernel32", EntryPoint = "DeleteFileA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int DeleteFile([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);

		//用来设置文件属性
		[DllImport("kernel32", EntryPoint = "SetFileAttributesA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int SetFileAttributes([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName, int dwFileAttributes);

		//创建文件，获取文件句柄
		//要创建的文件的路径和名称
		//存取方式
		//文件共享方式
		//无
		//创建方式
		//文件属性
		//无
		[DllImport("kernel32", EntryPoint = "CreateFileA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int CreateFile([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName, int dwDesiredAccess, int dwShareMode, int lpSecurityAttributes, int dwCreationDisposition, int dwFlagsAndAttributes, int hTemplateFile);

		//获取系统系统目录
		[DllImport("kernel32", EntryPoint = "GetSystemDirectoryA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int GetSystemDirectory([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpBuffer, int nSize);

		//读取许可的被监听器共享内存信息
		public static short ReadMonitor(string sModel, ref object ErrDesc)
		{
			// Receives the byte count stored at the start of the shared block.
			int DataValue = 0;
			int hFile;
			int hMapFile;
			string dataTmp;
			string fileName;
			byte[] dataBuffer;
			string[] aryLicSvr;
			string[] aryLicSvrData;
			object tVal;
			object tSrc;
			// Stays 0 when the mapping is missing, the text is empty, the model is not found or an
			// exception occurs.
			short result = 0;

			try
			{
				// Cleared first so an empty ErrDesc means no failure was detected.
				ErrDesc = "";

				//在共享内存中打开监听器映射对象
				fileName = STR_FILENAME;
				hFile = OpenFileMapping(FILE_MAP_READ, 0, ref fileName);
				// Win32 error 2 (file not found) means no mapping by that name exists. Any other
				// failure falls through with hFile 0, so MapViewOfFile fails and the method
				// returns 0 with ErrDesc empty.
				if (hFile == 0 & Marshal.GetLastWin32Error() == 2)
				{
					ErrDesc = "加密狗监听器没有启动，无法获取许可。";
				}
				else
				{
					//在监听器映射上创建一个内存映射
					hMapFile = MapViewOfFile(hFile, FILE_MAP_READ, 0, 0, 0);
					//如果创建内存映射对象失败，则关闭监听器映射，退出
					if (hMapFile == 0)
					{
						CloseHandle(hFile);
						// Returns 0 without setting ErrDesc, so callers cannot tell this case from
						// "model not licensed".
						return result;
					}

					// Starting empty means a zero or negative count leads to the same message at
					// the empty-text check.
					dataTmp = "";
					//在内存的开始位置读取数据（读取前4个字节）
					tVal = DataValue;
					tSrc = hMapFile;
					CopyMemory(ref tVal, ref tSrc, 4);
					// CopyMemory takes both arguments by ref as objects, so the values are read
					// back out of the boxed copies afterwards.
					hMapFile = Conversions.ToInteger(tSrc);
					DataValue = Conversions.ToInteger(tVal);

					if (DataValue == 0)
					{
						ErrDesc = "加密狗监听器没有启动，无法获取许可。";
					}
					else
					{
						//读取双字节+字符长度
						if (DataValue > 0)
						{
							dataBuffer = new byte[checked(DataValue - 1 + 1)];
							tVal = dataBuffer[0];
							// The text starts 4 bytes past the view start, after the count;
							// checked arithmetic sends an overflow to the catch block.
							tSrc = checked(hMapFile + 4);
							CopyMemory(ref tVal, ref tSrc, DataValue);
							//再复制回数组
							dataBuffer[0] = Conversions.ToByte(tVal);
							// UTF-16 uses two bytes per character, so DataValue counts bytes: 10
							// bytes decode to 5 characters.
							dataTmp = Encoding.Unicode.GetString(dataBuffer);
						}

						if (dataTmp == "")
						{
							ErrDesc = "加密狗监听器没有启动，无法获取许可。";
						}
						else
						{
							//关闭视窗
							tVal = hMapFile;
							UnmapViewOfFile(ref tVal);
							hMapFile = Conversions.ToInteger(tVal);
							//关闭监听器映射
							CloseHandle(hFile);

							result = 0;
							// With no model name the view is released and 0 is returned without
							// parsing.
							if (!string.IsNullOrEmpty(sModel))
							{
								// Text "A,B##3,5" with sModel "B" gives names {A,B} and values
								// {3,5}; the match at index 1 returns 5. The first matching name
								// wins. A missing "##", a shorter value list or a non-numeric
								// value throws, and the exception lands in the catch block.
								aryLicSvrData = Strings.Split(dataTmp, "##", -1, CompareMethod.Binary);
								aryLicSvr = Strings.Split(aryLicSvrData[0], ",", -1, CompareMethod.Binary);
								aryLicSvrData = Strings.Split(aryLicSvrData[1], ",", -1, CompareMethod.Binary);

								int llb = Information.LBound(aryLicSvr, 1);
								int lub = Information.UBound(aryLicSvr, 1);
								for (int lst = llb; lst <= lub; lst++)
								{
									if (aryLicSvr[lst] == sModel)
									{
										result = Conversions.ToShort(aryLicSvrData[lst]);
										break;
									}
								}
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// The message goes into ErrDesc before RaiseError is called. Unless RaiseError
				// throws, the caller gets 0, because a non-zero result is assigned only right
				// before the break.
				ProjectData.SetProjectError(ex);
				ErrDesc = "获取许可发生错误：" + ex.Message;
				UFIDA.U8.DRP.Lib.Base.ComPlus.U8DRP_ComPlusBase.RaiseError("Monitor", "ReadMonitor");
				ProjectData.ClearProjectError();
			}

			return result;
		}

		//获取系统目录
		public static object GetSystemPath()
		{
			int rc;
			// The buffer holds 100 zero characters. GetSystemDirectory returns the path length, or
			// 0 on failure.
			string sDir = new string('\0', 100);
			rc = GetSystemDirectory(ref sDir, 100);

			if (rc != 0)
			{
				// For "C:\Windows" followed by zeros, InStr finds the first zero at 11 and Left
				// keeps 10 characters. If the path did not fit, the buffer stays all zeros, InStr
				// returns 1 and the result is "".
				return Strings.Left(sDir, checked(Strings.InStr(sDir, "\0", CompareMethod.Binary) - 1));
			}
			else
			{
				return "";
			}
		}
	}
}
