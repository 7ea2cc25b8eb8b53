/* Stand-in for Windows' kernel32, which Mono on Linux cannot load: only the one function that
   MuilteDownload calls. Under Mono a FileStream's Handle is the file descriptor, so flushing its
   buffers to disk is an fsync. Returns non-zero on success, zero on failure (errno tells why). */
#include <unistd.h>
#include <stdint.h>

int FlushFileBuffers(intptr_t handle)
{
    return fsync((int)handle) == 0;
}
