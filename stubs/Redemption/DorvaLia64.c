/* Stand-in for the Redemption DLL's COM entry point, built as DorvaLia64.dll (see README).
 * DllGetClassObject hands out a native class factory; its CreateInstance wraps a new managed
 * session of the Redemption stand-in (RDOSessionClass, reached through Mono's embedding API) in a
 * thin native object that answers IID_IUnknown itself and forwards every other interface to the
 * session's COM wrapper, so that RedemptionLoader's casts to IUnknown and RDOSession hold. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef struct { uint32_t data1; uint16_t data2, data3; uint8_t data4[8]; } GUID;

#define S_OK ((HRESULT)0)
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_OUTOFMEMORY ((HRESULT)0x8007000E)
#define E_FAIL ((HRESULT)0x80004005)
#define CLASS_E_NOAGGREGATION ((HRESULT)0x80040110)
#define CLASS_E_CLASSNOTAVAILABLE ((HRESULT)0x80040111)

static const GUID IID_IUnknown = {0x00000000, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IClassFactory = {0x00000001, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID CLSID_RDOSession = {0x8D12444C, 0x3270, 0x4D2B, {0xA9, 0xFA, 0x4C, 0xA5, 0x89, 0x22, 0xDB, 0x3A}};

typedef struct Unknown Unknown;
typedef struct {
    HRESULT (*QueryInterface)(Unknown *self, const GUID *iid, void **object);
    uint32_t (*AddRef)(Unknown *self);
    uint32_t (*Release)(Unknown *self);
    HRESULT (*CreateInstance)(Unknown *self, Unknown *outer, const GUID *iid, void **object);
    HRESULT (*LockServer)(Unknown *self, int32_t lock);
} Vtbl;
struct Unknown { const Vtbl *vtbl; };

static int same(const GUID *a, const GUID *b) { return memcmp(a, b, sizeof(GUID)) == 0; }

/* The session wrapper: counts its own references and holds one on the session's COM wrapper. */
typedef struct { const Vtbl *vtbl; uint32_t refs; Unknown *session; } Wrapper;

static uint32_t wrapper_add_ref(Unknown *self)
{
    return __sync_add_and_fetch(&((Wrapper *)self)->refs, 1);
}

static uint32_t wrapper_release(Unknown *self)
{
    Wrapper *wrapper = (Wrapper *)self;
    uint32_t refs = __sync_sub_and_fetch(&wrapper->refs, 1);
    if (refs == 0) {
        wrapper->session->vtbl->Release(wrapper->session);
        free(wrapper);
    }
    return refs;
}

static HRESULT wrapper_query_interface(Unknown *self, const GUID *iid, void **object)
{
    if (same(iid, &IID_IUnknown)) {
        wrapper_add_ref(self);
        *object = self;
        return S_OK;
    }
    return ((Wrapper *)self)->session->vtbl->QueryInterface(((Wrapper *)self)->session, iid, object);
}

static const Vtbl wrapper_vtbl = {wrapper_query_interface, wrapper_add_ref, wrapper_release, NULL, NULL};

/* A new managed session's COM pointer, from RDOSessionClass.NewSessionPointer, or NULL. */
static Unknown *new_session(void)
{
    void *(*image_loaded)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
    void *(*class_from_name)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*method_from_name)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    void *(*runtime_invoke)(void *, void *, void **, void **) = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    void *(*object_unbox)(void *) = dlsym(RTLD_DEFAULT, "mono_object_unbox");
    void *image, *klass, *method, *result, *exception = NULL;
    if (!image_loaded || !class_from_name || !method_from_name || !runtime_invoke || !object_unbox)
        return NULL;
    if (!(image = image_loaded("Redemption")) || !(klass = class_from_name(image, "Redemption", "RDOSessionClass")) ||
        !(method = method_from_name(klass, "NewSessionPointer", 0)))
        return NULL;
    result = runtime_invoke(method, NULL, NULL, &exception);
    return result && !exception ? *(Unknown **)object_unbox(result) : NULL;
}

static HRESULT factory_query_interface(Unknown *self, const GUID *iid, void **object)
{
    if (same(iid, &IID_IUnknown) || same(iid, &IID_IClassFactory)) {
        *object = self;
        return S_OK;
    }
    *object = NULL;
    return E_NOINTERFACE;
}

/* The factory is static: its count never reaches 0. */
static uint32_t factory_add_ref(Unknown *self) { return 2; }
static uint32_t factory_release(Unknown *self) { return 1; }
static HRESULT factory_lock_server(Unknown *self, int32_t lock) { return S_OK; }

static HRESULT factory_create_instance(Unknown *self, Unknown *outer, const GUID *iid, void **object)
{
    Wrapper *wrapper;
    HRESULT result;
    *object = NULL;
    if (outer)
        return CLASS_E_NOAGGREGATION;
    if (!(wrapper = malloc(sizeof *wrapper)))
        return E_OUTOFMEMORY;
    wrapper->vtbl = &wrapper_vtbl;
    wrapper->refs = 1;
    if (!(wrapper->session = new_session())) {
        free(wrapper);
        return E_FAIL;
    }
    result = wrapper_query_interface((Unknown *)wrapper, iid, object);
    wrapper_release((Unknown *)wrapper);
    return result;
}

static const Vtbl factory_vtbl = {factory_query_interface, factory_add_ref, factory_release,
                                  factory_create_instance, factory_lock_server};
static Unknown factory = {&factory_vtbl};

HRESULT DllGetClassObject(const GUID *clsid, const GUID *iid, void **object)
{
    *object = NULL;
    if (!same(clsid, &CLSID_RDOSession))
        return CLASS_E_CLASSNOTAVAILABLE;
    return factory_query_interface(&factory, iid, object);
}
