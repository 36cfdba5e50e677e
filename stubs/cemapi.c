/* Stand-in for the handheld's cemapi.dll: the mail program's send/receive is one line on standard error. */
#include <stdio.h>

int MailSyncMessages(const char *account, unsigned int flags)
{
    fprintf(stderr, "MailSyncMessages %s %u\n", account, flags);
    return 0;
}
