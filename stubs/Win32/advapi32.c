/* Stand-in for the Windows service control manager (advapi32), built as libadvapi32.so beside the
   program. There are no Windows services here: the manager can't be opened, so a query for the
   licence (dongle monitor) service always finds none. */
int OpenSCManagerA(const char *machineName, const char *databaseName, int desiredAccess)
{
    return 0;
}

int OpenServiceA(int manager, const char *serviceName, int desiredAccess)
{
    return 0;
}

int QueryServiceStatus(int service, void *status)
{
    return 0;
}

int CloseServiceHandle(int handle)
{
    return 1;
}
