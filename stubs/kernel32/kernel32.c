/*
 * Stand-in for kernel32.dll under Mono on Linux (stubs/, not a Windows DLL).
 *
 * It holds only the calls that FileIndexer makes: FindFirstFileExW, FindNextFileW and
 * FindClose (Enumerazione.vb) and LoadLibraryW (Db.vb). The listing is done for real
 * with opendir, readdir and lstat, and fills the WIN32_FIND_DATAW layout that
 * Enumerazione's DATI_RICERCA mirrors. The Windows error code goes back through errno,
 * which Mono reads as the last error for SetLastError:=True.
 *
 * FileIndexer.Core.dll.config maps kernel32.dll to this library (libkernel32.so).
 */
#include <dirent.h>
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERRORE_FILE_INESISTENTE 2
#define ERRORE_PERCORSO_INESISTENTE 3
#define ERRORE_ACCESSO_NEGATO 5
#define ERRORE_NESSUN_FILE 18

#define ATTRIBUTO_CARTELLA 0x10u
#define ATTRIBUTO_ARCHIVIO 0x20u
#define ATTRIBUTO_COLLEGAMENTO 0x400u
#define TAG_COLLEGAMENTO 0xA000000Cu

typedef uint16_t wchar16;

/* WIN32_FIND_DATAW: 592 bytes, the same order as DATI_RICERCA. */
typedef struct {
    uint32_t attributi;
    uint32_t creazione_bassa, creazione_alta;
    uint32_t accesso_basso, accesso_alto;
    uint32_t scrittura_bassa, scrittura_alta;
    uint32_t dimensione_alta, dimensione_bassa;
    uint32_t riservato0, riservato1;
    wchar16 nome[260];
    wchar16 nome_corto[14];
} dati_ricerca;

typedef struct {
    DIR *cartella;
    char *percorso;
} ricerca;

/* UTF-16 (with surrogate pairs) to a newly allocated UTF-8 string. */
static char *da_utf16(const wchar16 *testo) {
    size_t n = 0;
    while (testo[n]) n++;
    char *out = malloc(n * 3 + 1), *p = out;
    if (!out) return NULL;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = testo[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && testo[i + 1] >= 0xDC00 && testo[i + 1] < 0xE000) {
            c = 0x10000 + ((c - 0xD800) << 10) + (testo[i + 1] - 0xDC00);
            i++;
        }
        if (c < 0x80) *p++ = (char)c;
        else if (c < 0x800) { *p++ = (char)(0xC0 | c >> 6); *p++ = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { *p++ = (char)(0xE0 | c >> 12); *p++ = (char)(0x80 | ((c >> 6) & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
        else { *p++ = (char)(0xF0 | c >> 18); *p++ = (char)(0x80 | ((c >> 12) & 0x3F)); *p++ = (char)(0x80 | ((c >> 6) & 0x3F)); *p++ = (char)(0x80 | (c & 0x3F)); }
    }
    *p = 0;
    return out;
}

/* UTF-8 to UTF-16 in a buffer of 'quanti' units, always terminated. */
static void a_utf16(const char *testo, wchar16 *out, size_t quanti) {
    const unsigned char *s = (const unsigned char *)testo;
    size_t k = 0;
    while (*s && k + 1 < quanti) {
        uint32_t c = *s++;
        if (c >= 0xF0 && s[0] && s[1] && s[2]) { c = ((c & 0x07) << 18) | ((s[0] & 0x3F) << 12) | ((s[1] & 0x3F) << 6) | (s[2] & 0x3F); s += 3; }
        else if (c >= 0xE0 && s[0] && s[1]) { c = ((c & 0x0F) << 12) | ((s[0] & 0x3F) << 6) | (s[1] & 0x3F); s += 2; }
        else if (c >= 0xC0 && s[0]) { c = ((c & 0x1F) << 6) | (s[0] & 0x3F); s += 1; }
        if (c >= 0x10000) {
            if (k + 2 >= quanti) break;
            c -= 0x10000;
            out[k++] = (wchar16)(0xD800 + (c >> 10));
            out[k++] = (wchar16)(0xDC00 + (c & 0x3FF));
        } else out[k++] = (wchar16)c;
    }
    out[k] = 0;
}

/* Seconds and nanoseconds since 1970 to a FILETIME: 100 ns since 1601. */
static void a_filetime(struct timespec t, uint32_t *bassa, uint32_t *alta) {
    uint64_t v = ((uint64_t)t.tv_sec + 11644473600ULL) * 10000000ULL + (uint64_t)t.tv_nsec / 100;
    *bassa = (uint32_t)v;
    *alta = (uint32_t)(v >> 32);
}

/* Fills the record of one entry; the link itself is described, not its target. */
static void compila(ricerca *r, const char *nome, dati_ricerca *dati) {
    memset(dati, 0, sizeof *dati);
    a_utf16(nome, dati->nome, 260);
    size_t lung = strlen(r->percorso) + strlen(nome) + 2;
    char *completo = malloc(lung);
    if (!completo) return;
    strcpy(completo, r->percorso);
    strcat(completo, "/");
    strcat(completo, nome);
    struct stat st;
    if (lstat(completo, &st) == 0) {
        dati->attributi = ATTRIBUTO_ARCHIVIO;
        if (S_ISDIR(st.st_mode)) dati->attributi = ATTRIBUTO_CARTELLA;
        if (S_ISLNK(st.st_mode)) {
            struct stat destinazione;
            dati->attributi = ATTRIBUTO_COLLEGAMENTO |
                ((stat(completo, &destinazione) == 0 && S_ISDIR(destinazione.st_mode)) ? ATTRIBUTO_CARTELLA : ATTRIBUTO_ARCHIVIO);
            dati->riservato0 = TAG_COLLEGAMENTO;
        }
        /* Linux keeps no creation time here: the earlier of change and write time. */
        struct timespec creazione = st.st_ctim.tv_sec < st.st_mtim.tv_sec ? st.st_ctim : st.st_mtim;
        a_filetime(creazione, &dati->creazione_bassa, &dati->creazione_alta);
        a_filetime(st.st_atim, &dati->accesso_basso, &dati->accesso_alto);
        a_filetime(st.st_mtim, &dati->scrittura_bassa, &dati->scrittura_alta);
        dati->dimensione_alta = (uint32_t)((uint64_t)st.st_size >> 32);
        dati->dimensione_bassa = (uint32_t)st.st_size;
    }
    free(completo);
}

/* Turns "C:\x\*" style patterns into the folder to list: no \\?\ prefix, slashes, no "\*". */
static char *cartella_del_modello(const wchar16 *modello) {
    char *testo = da_utf16(modello);
    if (!testo) return NULL;
    char *inizio = testo;
    if (strncmp(inizio, "\\\\?\\", 4) == 0) inizio += 4;
    for (char *p = inizio; *p; p++) if (*p == '\\') *p = '/';
    size_t n = strlen(inizio);
    if (n >= 1 && inizio[n - 1] == '*') inizio[--n] = 0;
    if (n > 1 && inizio[n - 1] == '/') inizio[--n] = 0;
    char *cartella = strdup(n ? inizio : "/");
    free(testo);
    return cartella;
}

void *FindFirstFileExW(const wchar16 *modello, int livello, dati_ricerca *dati, int operazione, void *filtro, int opzioni) {
    (void)livello; (void)operazione; (void)filtro; (void)opzioni;
    ricerca *r = calloc(1, sizeof *r);
    if (!r || !(r->percorso = cartella_del_modello(modello))) { free(r); errno = ERRORE_ACCESSO_NEGATO; return (void *)(intptr_t)-1; }
    r->cartella = opendir(r->percorso);
    if (!r->cartella) {
        int errore = errno;
        free(r->percorso);
        free(r);
        errno = errore == EACCES ? ERRORE_ACCESSO_NEGATO
              : errore == ENOENT ? ERRORE_PERCORSO_INESISTENTE
              : errore == ENOTDIR ? ERRORE_FILE_INESISTENTE : ERRORE_ACCESSO_NEGATO;
        return (void *)(intptr_t)-1;
    }
    errno = 0;
    struct dirent *voce = readdir(r->cartella);
    if (!voce) {
        closedir(r->cartella);
        free(r->percorso);
        free(r);
        errno = ERRORE_FILE_INESISTENTE;
        return (void *)(intptr_t)-1;
    }
    compila(r, voce->d_name, dati);
    errno = 0;
    return r;
}

int FindNextFileW(void *maniglia, dati_ricerca *dati) {
    ricerca *r = maniglia;
    errno = 0;
    struct dirent *voce = readdir(r->cartella);
    if (!voce) {
        errno = errno ? ERRORE_ACCESSO_NEGATO : ERRORE_NESSUN_FILE;
        return 0;
    }
    compila(r, voce->d_name, dati);
    errno = 0;
    return 1;
}

int FindClose(void *maniglia) {
    ricerca *r = maniglia;
    if (!r || r == (void *)(intptr_t)-1) return 0;
    closedir(r->cartella);
    free(r->percorso);
    free(r);
    return 1;
}

void *LoadLibraryW(const wchar16 *percorso) {
    char *testo = da_utf16(percorso);
    if (!testo) return NULL;
    void *libreria = dlopen(testo, RTLD_NOW);
    free(testo);
    if (!libreria) errno = ERRORE_FILE_INESISTENTE;
    return libreria;
}
