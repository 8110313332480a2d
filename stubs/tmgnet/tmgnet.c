/* Stands in for tmgnet.dll, the driver of the FNL board (Ethernet to PROFIBUS DP master) that
   JalvoLix's ClsDPFNL reaches through the functions ClsElneroNet declares. It keeps the board's
   state in the process: the connect of a board named "IOLDT<ip>_<bus address>_<baud rate>" (as
   ClsINI.FNL_Create registers it; the ip must be a loopback address), the bus and slave
   parameters, the master init (followed by the in-ring event), the start of the data exchange,
   the diagnosis, the DDLM initiate/abort/read/write and the layer-2 read/write requests. Each
   request block is answered by a confirmation block that VBCheckReceiveBlock/VBGetReceiveBlock
   hand back. DPV1 record reads and writes go to the gateway head of stubs/FdtCommServer
   (clsGatewayHead.Dpv1, called through Mono's embedding API), so the slaves at the loaded bus
   addresses are that head. Built by the build beside JalvoLix as libtmgnet.so, where Mono's
   library lookup finds "tmgnet.dll". */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>
#include <stdio.h>
#include <stdint.h>

typedef unsigned char u8;
typedef unsigned short u16;
#define BLOCK 254                        /* the smallest block ClsElneroNet marshals (TMailboxData) */
#define CM_CON_DP 0x88
#define CM_CON_EVENT 0xC2
#define IN_RING 4

static struct { u8 group, b[BLOCK]; } queue[64];
static int head, tail;
static int connected;
static u8 master = 0xFF;
static u8 slave[128];                    /* 1: slave parameters loaded */
static u8 ident[128][2];

static void answer(u8 group, const u8 *b) {
    queue[tail % 64].group = group;
    memcpy(queue[tail % 64].b, b, BLOCK);
    tail++;
}

/* A DPV1 access on the head: returns 0 or the error code (error code 1 of the DPV1 answer); a
   read gives its data in out/outlen. */
static int dpv1(int write, int slot, int index, const u8 *data, int len, u8 *out, int *outlen) {
    static void *method, *(*invoke)(void *, void *, void **, void **), *(*array_new)(void *, void *, uintptr_t);
    static char *(*addr)(void *, int, uintptr_t);
    static uintptr_t (*length)(void *);
    static void *(*domain_get)(void), *(*byte_class)(void);
    *outlen = 0;
    if (!method) {
        Dl_info me;
        char path[4096];
        void *(*open)(void *, const char *) = dlsym(RTLD_DEFAULT, "mono_domain_assembly_open");
        void *(*image_of)(void *) = dlsym(RTLD_DEFAULT, "mono_assembly_get_image");
        void *(*class_of)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
        void *(*method_of)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
        invoke = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
        array_new = dlsym(RTLD_DEFAULT, "mono_array_new");
        addr = dlsym(RTLD_DEFAULT, "mono_array_addr_with_size");
        length = dlsym(RTLD_DEFAULT, "mono_array_length");
        domain_get = dlsym(RTLD_DEFAULT, "mono_domain_get");
        byte_class = dlsym(RTLD_DEFAULT, "mono_get_byte_class");
        if (!open || !invoke || !dladdr((void *)dpv1, &me)) return 0xB5;
        snprintf(path, sizeof path, "%s", me.dli_fname);
        strcpy(strrchr(path, '/') ? strrchr(path, '/') + 1 : path, "FdtCommServer.dll");
        void *assembly = open(domain_get(), path);
        void *cls = assembly ? class_of(image_of(assembly), "FdtCommServer", "clsGatewayHead") : NULL;
        method = cls ? method_of(cls, "Dpv1", 4) : NULL;
        if (!method) return 0xB5;
    }
    void *arr = array_new(domain_get(), byte_class(), len), *exc = NULL;
    memcpy(addr(arr, 1, 0), data, len);
    void *args[4] = {&write, &slot, &index, arr};
    void *res = invoke(method, NULL, args, &exc);
    if (exc || !res || length(res) < 1) return 0xB5;
    u8 *r = (u8 *)addr(res, 1, 0);
    *outlen = (int)length(res) - 1;
    memcpy(out, r + 1, *outlen);
    return r[0];
}

static int loopback(const char *board) {
    return strncmp(board, "IOLDT127.", 9) == 0;
}

u16 ConnectBoardEx(const char *board, u16 protocol, u16 *handle) {
    if (strncmp(board, "IOLDT", 5) != 0) return 1;     /* device not defined */
    if (!loopback(board)) return 2;                    /* no Ethernet connection */
    connected = 1;
    *handle = 1;
    return 0;
}

u16 ResetBoardEx(u16 handle) {
    if (!connected) return 2;
    head = tail = 0;
    return 0;
}

u16 DisconnectBoardEx(u16 handle) {
    connected = 0;
    head = tail = 0;
    return 0;
}

u16 VBSendRequestBlock(u16 handle, u8 *req) {
    u8 b[BLOCK], out[BLOCK];
    int n, err;
    if (!connected) return 2;
    memcpy(b, req, BLOCK);
    b[2] = 0;                                          /* result */
    switch (req[0]) {
    case 0x0A:                                         /* load bus parameter */
        break;
    case 0x00:                                         /* init DP master: then in ring */
        master = req[6];
        memset(slave, 0, sizeof slave);
        answer(CM_CON_DP, b);
        memset(b, 0, BLOCK);
        b[0] = IN_RING;
        answer(CM_CON_EVENT, b);
        return 0;
    case 0x01:                                         /* load slave parameters */
        slave[req[4] & 127] = 1;
        ident[req[4] & 127][0] = req[9];
        ident[req[4] & 127][1] = req[8];
        break;
    case 0x02:                                         /* start data exchange */
    case 0x04:                                         /* outputs are OK */
        break;
    case 0x60:                                         /* slave diagnosis */
        if (!slave[req[4] & 127]) { b[2] = 0xC3; break; }   /* no answer */
        b[2] = 0x20;
        b[5] = 6;
        b[6] = 0; b[7] = 0x0C; b[8] = 0; b[9] = master;
        b[10] = ident[req[4] & 127][0]; b[11] = ident[req[4] & 127][1];
        break;
    case 0x43:                                         /* DDLM initiate */
        if (!slave[req[5] & 127]) b[2] = 0xC3;
        b[5] = 240;                                    /* max length of a data unit */
        break;
    case 0x44:                                         /* DDLM abort */
        b[7] = 0;
        break;
    case 0x40:                                         /* DDLM read */
    case 0x41:                                         /* DDLM write */
        err = dpv1(req[0] == 0x41, req[5], req[6], req + 8, req[0] == 0x41 ? req[7] : 0, out, &n);
        if (err) { b[2] = 9; b[6] = (u8)err; break; }
        if (req[0] == 0x40) { b[7] = (u8)n; memcpy(b + 8, out, n); }
        break;
    case 0xF0:                                         /* layer-2 read (5E) / write (5F) */
        err = dpv1(req[9] == 0x5F, req[10], req[11], req + 13, req[9] == 0x5F ? req[12] : 0, out, &n);
        if (err) { b[9] = req[9] | 0x80; b[11] = (u8)err; break; }
        if (req[9] == 0x5E) { b[12] = (u8)n; memcpy(b + 13, out, n); b[8] = (u8)(4 + n); }
        break;
    default:
        return 1;
    }
    answer(CM_CON_DP, b);
    return 0;
}

u16 VBCheckReceiveBlock(u16 handle, u16 *group, u16 *service) {
    if (!connected) return 2;
    if (head == tail) { *group = *service = 0xFFFF; return 0; }
    *group = queue[head % 64].group;
    *service = queue[head % 64].b[0];
    return 0;
}

u16 VBGetReceiveBlock(u16 handle, u8 *box, u16 *mbresult, u8 maxDataLen) {
    if (!connected || head == tail) return 2;
    memcpy(box, queue[head % 64].b, BLOCK);
    head++;
    *mbresult = BLOCK;
    return 0;
}

u16 PutProcessDataEx(u16 handle, u16 offset, u16 len, const char *data, u16 userLock) {
    if (offset + len > 4096) return 1;                 /* beyond the board's process image */
    return 0;
}

void VBGetELNEROErrorMessage(u16 code, u16 language, char *buffer, u16 size) {
    snprintf(buffer, size, "FNL error %u", code);
}
