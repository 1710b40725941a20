/* Stand-in for bitdragdrop.dll (a native COM server, not on Mono), native half: a COM object
 * with IUnknown and IConnectionPoint whose Advise and Unadvise call back into the managed half,
 * so that the interop assembly holds a real COM object it can release. */
#include <stdlib.h>
#include <string.h>

typedef long HRESULT;
typedef struct { unsigned char bytes[16]; } IID;
typedef HRESULT (*AdviseCallback)(void *sink, unsigned int *cookie);
typedef HRESULT (*UnadviseCallback)(unsigned int cookie);

typedef struct Point { void **vtable; int refs; AdviseCallback advise; UnadviseCallback unadvise; } Point;

static const IID IUnknownIid = {{0,0,0,0, 0,0, 0,0, 0xC0,0,0,0,0,0,0,0x46}};
static const IID ConnectionPointIid = {{0x86,0xB2,0x96,0xB1, 0xB4,0xBA, 0x1A,0x10, 0xB6,0x9C,0x00,0xAA,0x00,0x34,0x1D,0x07}};

static unsigned int AddRef(Point *p) { return ++p->refs; }

static unsigned int Release(Point *p)
{
    int refs = --p->refs;
    if (refs == 0) free(p);
    return refs;
}

static HRESULT QueryInterface(Point *p, const IID *iid, void **out)
{
    if (memcmp(iid, &IUnknownIid, sizeof(IID)) && memcmp(iid, &ConnectionPointIid, sizeof(IID))) {
        *out = NULL;
        return 0x80004002L; /* E_NOINTERFACE */
    }
    *out = p;
    AddRef(p);
    return 0;
}

static HRESULT NotImplemented(Point *p) { (void)p; return 0x80004001L; }
static HRESULT Advise(Point *p, void *sink, unsigned int *cookie) { return p->advise(sink, cookie); }
static HRESULT Unadvise(Point *p, unsigned int cookie) { return p->unadvise(cookie); }

static void *PointVtable[] = {
    (void *)QueryInterface, (void *)AddRef, (void *)Release,
    (void *)NotImplemented, /* GetConnectionInterface */
    (void *)NotImplemented, /* GetConnectionPointContainer */
    (void *)Advise, (void *)Unadvise,
    (void *)NotImplemented  /* EnumConnections */
};

void *CreateConnectionPoint(AdviseCallback advise, UnadviseCallback unadvise)
{
    Point *p = calloc(1, sizeof *p);
    p->vtable = PointVtable;
    p->refs = 1;
    p->advise = advise;
    p->unadvise = unadvise;
    return p;
}
