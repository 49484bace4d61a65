// Stand-in for the COM+ object context (System.EnterpriseServices.ContextUtil), which Mono does not
// implement: the components run outside any COM+ transaction here, so there is never a transaction
// to vote on and each statement commits on its own.
namespace U860RM_Public.U860RM_Public
{
    internal static class ContextUtil
    {
        public static bool IsInTransaction
        {
            get { return false; }
        }

        public static void SetComplete() { }

        public static void SetAbort() { }
    }
}
