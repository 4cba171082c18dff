/* Stand-in for a running SOLIDWORKS session: a program file named SLDWORKS that only waits,
   so that Form7's process count finds it. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
