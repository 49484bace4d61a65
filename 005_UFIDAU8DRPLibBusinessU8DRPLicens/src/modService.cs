/*
 * Declares advapi32 service control manager functions, the SERVICE_STATUS structure they fill and
 * the constants a status check needs. The Win32 order is OpenSCManager, then OpenService with
 * SERVICE_QUERY_STATUS, then QueryServiceStatus. The caller compares dwCurrentState with
 * SERVICE_RUNNING and closes each opened handle with CloseServiceHandle.
 */
using System.Runtime.InteropServices;

namespace UFIDA.U8.DRP.Lib.Business.U8DRP_License
{
	// 定义服务Service声明和常量
	internal static class modService
	{
		//服务状态结构声明
		public struct SERVICE_STATUS
		{
			/// <summary>
			/// Seven 32-bit fields in Win32 SERVICE_STATUS order, because QueryServiceStatus fills
			/// the structure by position.
			/// </summary>
			public int dwServiceType;
			public int dwCurrentState;
			public int dwControlsAccepted;
			public int dwWin32ExitCode;
			public int dwServiceSpecificExitCode;
			public int dwCheckPoint;
			public int dwWaitHint;
		}

		//服务状态
		public const int SC_MANAGER_ALL_ACCESS = 983103;
		public const short SERVICE_QUERY_STATUS = 4;
		/// <summary>
		/// The database name OpenSCManager expects for the currently installed services.
		/// </summary>
		public const string SERVICES_ACTIVE_DATABASE = "ServicesActive";
		public const short SERVICE_RUNNING = 4;

		//===================================================================================
		//以下为服务操作需要用到的Win32API的声明
		//===================================================================================
		//获取服务状态
		[DllImport("advapi32.dll", EntryPoint = "QueryServiceStatus", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int QueryServiceStatus(int hService, ref SERVICE_STATUS lpServiceStatus);

		//调用指定的服务
		[DllImport("advapi32.dll", EntryPoint = "OpenServiceA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int OpenService(int hSCManager, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpServiceName, int dwDesiredAccess);

		//连接服务处理服务库
		//计算机名称
		//数据库将被打开
		[DllImport("advapi32.dll", EntryPoint = "OpenSCManagerA", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int OpenSCManager([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpMachineName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpDatabaseName, int dwDesiredAccess);

		//关闭服务
		[DllImport("advapi32.dll", EntryPoint = "CloseServiceHandle", ExactSpelling = true, CharSet = CharSet.Ansi, SetLastError = true)]
		public static extern int CloseServiceHandle(int hSCObject);
	}
}
