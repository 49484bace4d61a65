/*
 * Adds module J1 to the model file, then creates the IRM_ account with a default password.
 */
using System;

namespace UFIDA.Retail.CreateWindowsUser
{
    class Program
    {
        static void Main(string[] args)
        {
            User.Addenvoice();
            User.CreateNTUser(
                "IRM_" + System.Environment.MachineName,
                "",
                "用户连锁零售管理系统内置帐户");
        }
    }
}
