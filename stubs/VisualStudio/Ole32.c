/* Stand-in for Windows' Ole32.dll: only CoRegisterMessageFilter, which 003 calls to register and
   revoke its message filter. There are no COM calls to filter here, so it keeps no filter,
   hands back no previous one and reports S_OK. */
int CoRegisterMessageFilter(void *newFilter, void **oldFilter)
{
    (void)newFilter;
    if (oldFilter)
        *oldFilter = 0;
    return 0;
}
