/*
 * Stand-in for TestEngine.dll, the library that runs production tests on a chip through a
 * transport. Only its version call, the one call the TrueTest Tester makes, is here.
 */
#include <stdint.h>
#include <string.h>

int32_t teGetVersion(char *buf)
{
    strcpy(buf, "TestEngine stand-in 1.0.0");
    return 0;
}
