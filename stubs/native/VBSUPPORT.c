/*
 * Stand-in for the native VBSUPPORT.DLL, which is not to be had: CHALLENGED_PASSWORD, the answer
 * to a server's ";PQ:" login challenge. Its rule (this stand-in's own; stubs/cms/cms.py checks
 * with the same rule): the 32-bit FNV-1a hash of the challenge's characters followed by the
 * password's characters, written to *result; it always returns true. The caller sends the middle
 * eight digits of that number padded to ten as ";PR: dddddddd".
 * Built by the README's build command as libVBSUPPORT.DLL.so, which Mono finds for "VBSUPPORT.DLL".
 */
int CHALLENGED_PASSWORD(const char *challenge, const char *password, unsigned int *result)
{
    unsigned int hash = 2166136261u;
    const char *p;
    for (p = challenge ? challenge : ""; *p; p++) hash = (hash ^ (unsigned char)*p) * 16777619u;
    for (p = password ? password : ""; *p; p++) hash = (hash ^ (unsigned char)*p) * 16777619u;
    *result = hash;
    return 1;
}
