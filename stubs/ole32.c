/* Stand-in for the Windows shell's ShellLink COM class, for Mono's COM interop: built into libole32.so,
   found as ole32.dll through LD_LIBRARY_PATH. CoCreateInstance of CLSID_ShellLink gives an object with
   IShellLinkW and IPersistFile; SetDescription and SetPath keep their strings, IPersistFile.Save writes
   them as text to the link file. Every other method returns E_NOTIMPL. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK 0
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_FAIL ((HRESULT)0x80004005)
#define CLASS_E_CLASSNOTAVAILABLE ((HRESULT)0x80040111)

static const GUID CLSID_ShellLink = {0x00021401, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IUnknown = {0x00000000, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IShellLinkW = {0x000214F9, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IPersistFile = {0x0000010B, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};

typedef struct {
    void **link_vtbl;    /* IShellLinkW, also IUnknown */
    void **persist_vtbl; /* IPersistFile */
    int refs;
    char *description;
    char *path;
} ShellLink;

#define FROM_PERSIST(p) ((ShellLink *)((char *)(p) - sizeof(void *)))

/* UTF-16 string to a new UTF-8 string */
static char *utf8(const uint16_t *s) {
    size_t n = 0;
    while (s[n]) n++;
    char *out = malloc(n * 3 + 1), *o = out;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *o++ = c;
        else if (c < 0x800) { *o++ = 0xC0 | c >> 6; *o++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *o++ = 0xE0 | c >> 12; *o++ = 0x80 | (c >> 6 & 0x3F); *o++ = 0x80 | (c & 0x3F); }
        else { *o++ = 0xF0 | c >> 18; *o++ = 0x80 | (c >> 12 & 0x3F); *o++ = 0x80 | (c >> 6 & 0x3F); *o++ = 0x80 | (c & 0x3F); }
    }
    *o = 0;
    return out;
}

static HRESULT query_interface(ShellLink *self, const GUID *iid, void **out) {
    if (!memcmp(iid, &IID_IUnknown, sizeof(GUID)) || !memcmp(iid, &IID_IShellLinkW, sizeof(GUID)))
        *out = &self->link_vtbl;
    else if (!memcmp(iid, &IID_IPersistFile, sizeof(GUID)))
        *out = &self->persist_vtbl;
    else {
        *out = NULL;
        return E_NOINTERFACE;
    }
    self->refs++;
    return S_OK;
}

static uint32_t release(ShellLink *self) {
    int refs = --self->refs;
    if (refs == 0) {
        free(self->description);
        free(self->path);
        free(self);
    }
    return refs;
}

static HRESULT link_query_interface(ShellLink *self, const GUID *iid, void **out) { return query_interface(self, iid, out); }
static uint32_t link_add_ref(ShellLink *self) { return ++self->refs; }
static uint32_t link_release(ShellLink *self) { return release(self); }

static HRESULT link_set_description(ShellLink *self, const uint16_t *name) {
    free(self->description);
    self->description = utf8(name);
    return S_OK;
}

static HRESULT link_set_path(ShellLink *self, const uint16_t *file) {
    free(self->path);
    self->path = utf8(file);
    return S_OK;
}

static HRESULT persist_query_interface(void *p, const GUID *iid, void **out) { return query_interface(FROM_PERSIST(p), iid, out); }
static uint32_t persist_add_ref(void *p) { return ++FROM_PERSIST(p)->refs; }
static uint32_t persist_release(void *p) { return release(FROM_PERSIST(p)); }

static HRESULT persist_save(void *p, const uint16_t *file_name, int32_t remember) {
    ShellLink *self = FROM_PERSIST(p);
    (void)remember;
    char *name = utf8(file_name);
    FILE *f = fopen(name, "w");
    free(name);
    if (!f) return E_FAIL;
    fprintf(f, "Target=%s\nDescription=%s\n", self->path ? self->path : "", self->description ? self->description : "");
    return fclose(f) == 0 ? S_OK : E_FAIL;
}

static HRESULT not_implemented(void) { return E_NOTIMPL; }

static void *link_vtbl[21];
static void *persist_vtbl[9];

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out) {
    (void)outer;
    (void)context;
    *out = NULL;
    if (memcmp(clsid, &CLSID_ShellLink, sizeof(GUID))) return CLASS_E_CLASSNOTAVAILABLE;
    if (!link_vtbl[0]) {
        for (int i = 0; i < 21; i++) link_vtbl[i] = (void *)not_implemented;
        for (int i = 0; i < 9; i++) persist_vtbl[i] = (void *)not_implemented;
        link_vtbl[0] = (void *)link_query_interface;
        link_vtbl[1] = (void *)link_add_ref;
        link_vtbl[2] = (void *)link_release;
        link_vtbl[7] = (void *)link_set_description;
        link_vtbl[20] = (void *)link_set_path;
        persist_vtbl[0] = (void *)persist_query_interface;
        persist_vtbl[1] = (void *)persist_add_ref;
        persist_vtbl[2] = (void *)persist_release;
        persist_vtbl[6] = (void *)persist_save;
    }
    ShellLink *self = calloc(1, sizeof(ShellLink));
    self->link_vtbl = link_vtbl;
    self->persist_vtbl = persist_vtbl;
    HRESULT hr = query_interface(self, iid, out);
    if (hr != S_OK) free(self);
    return hr;
}
