/* Stand-in for the native TestDll.dll that DirectoryMonitorService (001) calls once at start as a
   library check: Create(x) makes an object holding x, AttemptAdd(obj, y) returns its value plus y. */
#include <stdlib.h>

typedef struct { int value; } Adder;

void *Create(int x)
{
    Adder *a = malloc(sizeof(Adder));
    a->value = x;
    return a;
}

int AttemptAdd(void *a, int y)
{
    return ((Adder *)a)->value + y;
}
