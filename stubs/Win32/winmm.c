/* Stand-in for the Windows DLL winmm.dll: the multimedia file (mmio) calls that src/Signal.vb
 * declares, reading and writing RIFF files over the C library's file calls. Built as
 * libwinmm.so, which Mono loads for "winmm.dll". */
#include <stdio.h>
#include <stdint.h>

typedef struct {
    uint32_t ckid, cksize, fccType, dwDataOffset, dwFlags;
} MMCKINFO;

#define MMIO_WRITE 0x0001
#define MMIO_CREATE 0x1000
#define MMIO_FINDCHUNK 0x0010
#define MMIO_FINDRIFF 0x0020
#define MMIO_CREATERIFF 0x0020
#define MMIO_DIRTY 0x10000000
#define MMIOERR_CHUNKNOTFOUND 265
#define MMIOERR_CANNOTWRITE 263

static uint32_t fourcc(const char *s) {
    return (uint32_t)s[0] | (uint32_t)s[1] << 8 | (uint32_t)s[2] << 16 | (uint32_t)s[3] << 24;
}

FILE *mmioOpenA(const char *name, int info, int flags) {
    return fopen(name, (flags & (MMIO_CREATE | MMIO_WRITE)) ? "w+b" : "rb");
}

int mmioClose(FILE *f, int flags) {
    return fclose(f);
}

int mmioStringToFOURCCA(const char *s, int flags) {
    char c[4] = {' ', ' ', ' ', ' '};
    for (int i = 0; i < 4 && s[i]; i++)
        c[i] = s[i];
    return (int)fourcc(c);
}

int mmioRead(FILE *f, void *buf, int n) {
    return (int)fread(buf, 1, n, f);
}

int mmioWrite(FILE *f, const void *buf, int n) {
    return (int)fwrite(buf, 1, n, f);
}

int mmioSeek(FILE *f, int offset, int origin) {
    if (fseek(f, offset, origin) != 0)
        return -1;
    return (int)ftell(f);
}

/* Reads the chunk header at the current position; a RIFF or LIST chunk also has its form type. */
static int readheader(FILE *f, MMCKINFO *ck) {
    uint32_t h[2];
    if (fread(h, 4, 2, f) != 2)
        return 0;
    ck->ckid = h[0];
    ck->cksize = h[1];
    ck->dwDataOffset = (uint32_t)ftell(f);
    ck->dwFlags = 0;
    if (h[0] == fourcc("RIFF") || h[0] == fourcc("LIST"))
        return fread(&ck->fccType, 4, 1, f) == 1;
    return 1;
}

/* Descends into the next chunk, or with MMIO_FINDRIFF / MMIO_FINDCHUNK into the first RIFF form
 * of lpck's fccType / chunk of lpck's ckid from here, not past the end of the parent. A RIFF form
 * is searched at the top level, so the parent is then not read. */
int mmioDescend(FILE *f, MMCKINFO *lpck, const MMCKINFO *parent, int flags) {
    long end = -1;
    MMCKINFO ck;
    if ((flags & MMIO_FINDCHUNK) && parent)
        end = (long)parent->dwDataOffset + parent->cksize;
    for (;;) {
        long start = ftell(f);
        if ((end >= 0 && start + 8 > end) || !readheader(f, &ck))
            return MMIOERR_CHUNKNOTFOUND;
        if (!(flags & (MMIO_FINDRIFF | MMIO_FINDCHUNK)) ||
            ((flags & MMIO_FINDRIFF) && ck.ckid == fourcc("RIFF") && ck.fccType == lpck->fccType) ||
            ((flags & MMIO_FINDCHUNK) && ck.ckid == lpck->ckid)) {
            *lpck = ck;
            return 0;
        }
        if (fseek(f, (long)ck.dwDataOffset + ck.cksize + (ck.cksize & 1), SEEK_SET) != 0)
            return MMIOERR_CHUNKNOTFOUND;
    }
}

/* Writes a chunk header (with the form type for MMIO_CREATERIFF) and marks it for mmioAscend. */
int mmioCreateChunk(FILE *f, MMCKINFO *lpck, int flags) {
    if (flags & MMIO_CREATERIFF)
        lpck->ckid = fourcc("RIFF");
    if (fwrite(&lpck->ckid, 4, 1, f) != 1 || fwrite(&lpck->cksize, 4, 1, f) != 1)
        return MMIOERR_CANNOTWRITE;
    lpck->dwDataOffset = (uint32_t)ftell(f);
    if ((flags & MMIO_CREATERIFF) && fwrite(&lpck->fccType, 4, 1, f) != 1)
        return MMIOERR_CANNOTWRITE;
    lpck->dwFlags = MMIO_DIRTY;
    return 0;
}

/* Leaves a chunk. One that mmioCreateChunk made gets its real size written and is padded to an
 * even length; one that was read is skipped to its end. */
int mmioAscend(FILE *f, MMCKINFO *lpck, int flags) {
    if (lpck->dwFlags & MMIO_DIRTY) {
        long pos = ftell(f);
        uint32_t size = (uint32_t)(pos - lpck->dwDataOffset);
        if (size & 1)
            fputc(0, f);
        if (size != lpck->cksize) {
            lpck->cksize = size;
            fseek(f, (long)lpck->dwDataOffset - 4, SEEK_SET);
            if (fwrite(&size, 4, 1, f) != 1)
                return MMIOERR_CANNOTWRITE;
        }
        lpck->dwFlags = 0;
    }
    return fseek(f, (long)lpck->dwDataOffset + lpck->cksize + (lpck->cksize & 1), SEEK_SET);
}
