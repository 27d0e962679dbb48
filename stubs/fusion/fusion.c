/*
 * Stand-in for fusion.dll, the assembly cache API of the .NET Framework on Windows, which can't be
 * had here. It does the work of the part _Fusion calls: CreateAssemblyEnum over the global
 * assembly cache, IAssemblyEnum.GetNextAssembly and IAssemblyName.GetDisplayName, as COM objects
 * (IUnknown's three methods, then the interface's, in the documented order) that Mono's COM
 * interop calls. The cache is the running Mono's: <root>/mono/gac/<name>/<version>_<culture>_<token>/,
 * <root> being the runtime's own assembly root (mono_assembly_getrootdir, e.g. /usr/lib).
 * Built into libfusion.so beside App.dll, where Mono finds it for DllImport("fusion.dll").
 */
#include <dirent.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef uint16_t WCHAR; /* LPWSTR as the runtime marshals it: UTF-16 */
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK 0
#define S_FALSE 1
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define E_OUTOFMEMORY ((HRESULT)0x8007000E)
#define E_NOT_SUFFICIENT_BUFFER ((HRESULT)0x8007007A)
#define ASM_CACHE_GAC 2
#define ASM_DISPLAYF_VERSION 1
#define ASM_DISPLAYF_CULTURE 2
#define ASM_DISPLAYF_PUBLIC_KEY_TOKEN 4

extern const char *mono_assembly_getrootdir(void);

static const GUID IID_IUnknown = {0x00000000, 0x0000, 0x0000, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IAssemblyName = {0xCD193BC0, 0xB4BC, 0x11d2, {0x98, 0x33, 0x00, 0xC0, 0x4F, 0xC3, 0x1D, 0x2E}};
static const GUID IID_IAssemblyEnum = {0x21b8916c, 0xf28e, 0x11d2, {0xa4, 0x73, 0x00, 0xc0, 0x4f, 0x8e, 0xf4, 0x48}};

/* Every object starts with its vtable pointer and a reference count; free_fn frees the rest. */
typedef struct Object {
    const void *vtbl;
    int refs;
    void (*free_fn)(struct Object *);
} Object;

static HRESULT query_interface(Object *self, const GUID *riid, const GUID *own, void **ppv)
{
    if (!ppv) return E_POINTER;
    if (memcmp(riid, &IID_IUnknown, sizeof(GUID)) && memcmp(riid, own, sizeof(GUID))) {
        *ppv = NULL;
        return E_NOINTERFACE;
    }
    __atomic_add_fetch(&self->refs, 1, __ATOMIC_SEQ_CST);
    *ppv = self;
    return S_OK;
}

static uint32_t add_ref(Object *self)
{
    return __atomic_add_fetch(&self->refs, 1, __ATOMIC_SEQ_CST);
}

static uint32_t release(Object *self)
{
    int refs = __atomic_sub_fetch(&self->refs, 1, __ATOMIC_SEQ_CST);
    if (refs == 0) self->free_fn(self);
    return refs;
}

/* IAssemblyName: one assembly of the cache. */
typedef struct {
    Object base;
    char *name, *version, *culture, *token;
} AssemblyName;

static HRESULT name_query_interface(Object *self, const GUID *riid, void **ppv)
{
    return query_interface(self, riid, &IID_IAssemblyName, ppv);
}

/* SetProperty, GetProperty and Finalize: slots before GetDisplayName that nothing calls. */
static HRESULT name_not_implemented(void)
{
    return E_NOTIMPL;
}

static HRESULT name_get_display_name(AssemblyName *self, WCHAR *buffer, uint32_t *length, uint32_t flags)
{
    char text[1024];
    int n = snprintf(text, sizeof text, "%s", self->name);
    if (flags & ASM_DISPLAYF_VERSION)
        n += snprintf(text + n, sizeof text - n, ", Version=%s", self->version);
    if (flags & ASM_DISPLAYF_CULTURE)
        n += snprintf(text + n, sizeof text - n, ", Culture=%s", *self->culture ? self->culture : "neutral");
    if (flags & ASM_DISPLAYF_PUBLIC_KEY_TOKEN)
        n += snprintf(text + n, sizeof text - n, ", PublicKeyToken=%s", *self->token ? self->token : "null");
    if (!length) return E_POINTER;
    uint32_t needed = (uint32_t)strlen(text) + 1;
    if (!buffer || *length < needed) {
        *length = needed;
        return E_NOT_SUFFICIENT_BUFFER;
    }
    /* Widened byte by byte: the cache's folder names are ASCII. */
    for (uint32_t i = 0; i < needed; i++) buffer[i] = (unsigned char)text[i];
    *length = needed;
    return S_OK;
}

static void name_free(Object *self)
{
    AssemblyName *an = (AssemblyName *)self;
    free(an->name);
    free(an);
}

static const void *name_vtbl[] = {
    name_query_interface, add_ref, release,
    name_not_implemented, name_not_implemented, name_not_implemented, name_get_display_name,
};

/* IAssemblyEnum: the cache's assembly folders, read when the enumeration is created. */
typedef struct {
    Object base;
    char **names; /* "<name>/<version>_<culture>_<token>" */
    int count, next;
} AssemblyEnum;

static HRESULT enum_query_interface(Object *self, const GUID *riid, void **ppv)
{
    return query_interface(self, riid, &IID_IAssemblyEnum, ppv);
}

static HRESULT enum_get_next_assembly(AssemblyEnum *self, void *reserved, AssemblyName **ppName, uint32_t flags)
{
    if (!ppName) return E_POINTER;
    *ppName = NULL;
    if (self->next >= self->count) return S_FALSE;
    AssemblyName *an = calloc(1, sizeof *an);
    if (!an || !(an->name = strdup(self->names[self->next]))) {
        free(an);
        return E_OUTOFMEMORY;
    }
    self->next++;
    an->base.vtbl = name_vtbl;
    an->base.refs = 1;
    an->base.free_fn = name_free;
    /* Split "<name>/<version>_<culture>_<token>" in place. */
    an->version = strchr(an->name, '/');
    *an->version++ = 0;
    an->culture = strchr(an->version, '_');
    *an->culture++ = 0;
    an->token = strchr(an->culture, '_');
    *an->token++ = 0;
    *ppName = an;
    return S_OK;
}

static void enum_free(Object *self)
{
    AssemblyEnum *ae = (AssemblyEnum *)self;
    for (int i = 0; i < ae->count; i++) free(ae->names[i]);
    free(ae->names);
    free(ae);
}

static const void *enum_vtbl[] = {
    enum_query_interface, add_ref, release, enum_get_next_assembly,
};

static int is_entry(const struct dirent *entry)
{
    return entry->d_name[0] != '.';
}

/* A version folder's name has exactly two '_': <version>_<culture>_<token>. */
static int is_version_folder(const char *folder)
{
    const char *first = strchr(folder, '_');
    return first && strchr(first + 1, '_') && !strchr(strchr(first + 1, '_') + 1, '_');
}

static HRESULT add_name(AssemblyEnum *ae, const char *name, const char *folder)
{
    char **names = realloc(ae->names, (ae->count + 1) * sizeof *names);
    if (!names) return E_OUTOFMEMORY;
    ae->names = names;
    size_t size = strlen(name) + strlen(folder) + 2;
    if (!(names[ae->count] = malloc(size))) return E_OUTOFMEMORY;
    snprintf(names[ae->count++], size, "%s/%s", name, folder);
    return S_OK;
}

static HRESULT read_cache(AssemblyEnum *ae)
{
    char gac[4096], path[4096];
    struct dirent **names, **folders;
    HRESULT hr = S_OK;
    snprintf(gac, sizeof gac, "%s/mono/gac", mono_assembly_getrootdir());
    int n = scandir(gac, &names, is_entry, alphasort);
    for (int i = 0; i < n; i++) {
        snprintf(path, sizeof path, "%s/%s", gac, names[i]->d_name);
        int m = scandir(path, &folders, is_entry, alphasort);
        for (int j = 0; j < m; j++) {
            if (hr == S_OK && is_version_folder(folders[j]->d_name))
                hr = add_name(ae, names[i]->d_name, folders[j]->d_name);
            free(folders[j]);
        }
        if (m >= 0) free(folders);
        free(names[i]);
    }
    if (n >= 0) free(names);
    return hr;
}

/* Only the whole global assembly cache is listed: no name filter, no other caches. */
HRESULT CreateAssemblyEnum(AssemblyEnum **pEnum, void *pUnkReserved, void *pName, uint32_t dwFlags, void *pvReserved)
{
    if (!pEnum) return E_POINTER;
    *pEnum = NULL;
    if (pName || dwFlags != ASM_CACHE_GAC) return E_NOTIMPL;
    AssemblyEnum *ae = calloc(1, sizeof *ae);
    if (!ae) return E_OUTOFMEMORY;
    ae->base.vtbl = enum_vtbl;
    ae->base.refs = 1;
    ae->base.free_fn = enum_free;
    HRESULT hr = read_cache(ae);
    if (hr != S_OK) {
        enum_free(&ae->base);
        return hr;
    }
    *pEnum = ae;
    return S_OK;
}
