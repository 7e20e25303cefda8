/* Stand-in for Kernel32.dll outside Windows: CreateFile, handed on to Mono's own
   file layer (System.IO.MonoIO) so that FileStream accepts the handle. Loaded by a running mono. */
#include <fcntl.h>
#include <stdint.h>
#include <unistd.h>
#include <mono/metadata/debug-helpers.h>
#include <mono/metadata/appdomain.h>

static void *invoke(const char *signature, void **args)
{
    MonoMethodDesc *desc = mono_method_desc_new(signature, 1);
    MonoMethod *method = mono_method_desc_search_in_image(desc, mono_get_corlib());
    mono_method_desc_free(desc);
    return mono_object_unbox(mono_runtime_invoke(method, NULL, args, NULL));
}

intptr_t CreateFile(const char *name, uint32_t access, int32_t share, int32_t security,
                    int32_t disposition, uint32_t flags, int32_t template)
{
    /* GENERIC_READ and GENERIC_WRITE are the top two bits; FileAccess has Read 1, Write 2. */
    int32_t rights = (access >> 31 & 1) | (access >> 29 & 2), error;
    void *args[] = { mono_string_new(mono_domain_get(), name), &disposition, &rights, &share,
                     &flags, &error };
    intptr_t handle = *(intptr_t *)invoke("System.IO.MonoIO:Open(string,System.IO.FileMode,"
        "System.IO.FileAccess,System.IO.FileShare,System.IO.FileOptions,System.IO.MonoIOError&)", args);
    /* Mono ignores write-through; its handle is the descriptor, so swap in one opened with O_SYNC
       (O_RDONLY, O_WRONLY and O_RDWR are rights less one). */
    if (handle != -1 && (flags & 0x80000000)) {
        int synced = open(name, O_SYNC | (rights - 1));
        dup2(synced, handle);
        close(synced);
    }
    return handle;
}
