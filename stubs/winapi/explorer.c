/* Stand-in for the logged-on user's explorer process, whose token ProcessAsUser.Launch borrows:
   a program named explorer that only waits. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
