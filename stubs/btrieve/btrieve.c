/* Stand-in for the Btrieve engine's client library (w3btrv7), for running and testing LyGLB00D on a
 * machine without the engine. It exports BTRCALL and BTRCALLID with the parameters that lybtrcom's
 * Translate declares, and does the engine's work on a data file of its own plain text format:
 *   header lines "record N", "page N", "version N", an optional "owner NAME", and one line a key,
 *   "key" and its segments as offset:length:type (z zero-terminated string, i signed little-endian
 *   integer, b bytes); then "data" and one line a record slot in hexadecimal, "-" for a deleted one.
 * Every key is unique. Each change is written through to the file; one mutex guards each call.
 * The position block holds the handle (Int32 at 0), the current slot + 1 (Int32 at 4) and the
 * client id it was opened under (16 bytes at 8). */
#include <limits.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define NOTE "# Btrieve stand-in data file (stubs/btrieve/btrieve.c)"
#define MAXKEYS 32
#define MAXSEGS 16
#define MAXHANDLES 256
#define MAXLOCKS 256
#define KEYMAX 1024

typedef struct { int off, len; char type; } segment;
typedef struct { int nsegs, len; segment segs[MAXSEGS]; } bkey;
typedef struct bfile {
  struct bfile *next;
  char path[PATH_MAX], owner[256];
  int refs, reclen, page, version, nkeys, nslots, cap;
  bkey keys[MAXKEYS];
  unsigned char **slots; /* NULL for a deleted slot */
} bfile;
typedef struct { bfile *f; int mode, single, nmulti, multi[MAXLOCKS]; } handle;

static const unsigned char known[] = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 15, 22, 23, 24, 27,
                                       30, 33, 34, 35, 40, 44, 45 };
static pthread_mutex_t mutex = PTHREAD_MUTEX_INITIALIZER;
static bfile *files;
static handle handles[MAXHANDLES];
static char curdir[PATH_MAX];

static int hexval(char c) { return c <= '9' ? c - '0' : (c | 32) - 'a' + 10; }

/* Appends a slot holding rec (NULL: a deleted slot) and gives its number. */
static int add_slot(bfile *f, unsigned char *rec) {
  if (f->nslots == f->cap) {
    f->cap = f->cap ? 2 * f->cap : 16;
    f->slots = realloc(f->slots, f->cap * sizeof *f->slots);
  }
  f->slots[f->nslots] = rec;
  return f->nslots++;
}

static void free_file(bfile *f) {
  for (int s = 0; s < f->nslots; s++) free(f->slots[s]);
  free(f->slots);
  free(f);
}

static int load(bfile *f) {
  FILE *fp = fopen(f->path, "r");
  char *line = NULL;
  size_t cap = 0;
  ssize_t n;
  int indata = 0;
  if (!fp) return -1;
  while ((n = getline(&line, &cap, fp)) > 0) {
    while (n && (line[n - 1] == '\n' || line[n - 1] == '\r')) line[--n] = 0;
    if (indata) {
      unsigned char *rec = NULL;
      if (line[0] != '-' && n >= 2 * f->reclen) {
        rec = malloc(f->reclen);
        for (int i = 0; i < f->reclen; i++) rec[i] = hexval(line[2 * i]) << 4 | hexval(line[2 * i + 1]);
      }
      add_slot(f, rec);
    } else if (!strncmp(line, "record ", 7)) f->reclen = atoi(line + 7);
    else if (!strncmp(line, "page ", 5)) f->page = atoi(line + 5);
    else if (!strncmp(line, "version ", 8)) f->version = atoi(line + 8);
    else if (!strncmp(line, "owner ", 6)) snprintf(f->owner, sizeof f->owner, "%s", line + 6);
    else if (!strncmp(line, "key ", 4) && f->nkeys < MAXKEYS) {
      bkey *k = &f->keys[f->nkeys++];
      char *p = line + 3;
      int used;
      segment s;
      while (k->nsegs < MAXSEGS && sscanf(p, " %d:%d:%c%n", &s.off, &s.len, &s.type, &used) == 3) {
        k->segs[k->nsegs++] = s;
        k->len += s.len;
        p += used;
      }
    } else if (!strcmp(line, "data")) indata = 1;
  }
  free(line);
  fclose(fp);
  return indata && f->reclen > 0 ? 0 : -1;
}

static void save(bfile *f) {
  FILE *fp = fopen(f->path, "w");
  if (!fp) return;
  fprintf(fp, NOTE "\nrecord %d\npage %d\nversion %d\n", f->reclen, f->page, f->version);
  if (f->owner[0]) fprintf(fp, "owner %s\n", f->owner);
  for (int k = 0; k < f->nkeys; k++) {
    fputs("key", fp);
    for (int i = 0; i < f->keys[k].nsegs; i++)
      fprintf(fp, " %d:%d:%c", f->keys[k].segs[i].off, f->keys[k].segs[i].len, f->keys[k].segs[i].type);
    fputc('\n', fp);
  }
  fputs("data\n", fp);
  for (int s = 0; s < f->nslots; s++) {
    if (!f->slots[s]) fputc('-', fp);
    else for (int i = 0; i < f->reclen; i++) fprintf(fp, "%02x", f->slots[s][i]);
    fputc('\n', fp);
  }
  fclose(fp);
}

/* The key value of record rec along key k: its segments back to back. */
static void keyof(bfile *f, int k, const unsigned char *rec, unsigned char *out) {
  for (int i = 0; i < f->keys[k].nsegs; i++) {
    memcpy(out, rec + f->keys[k].segs[i].off, f->keys[k].segs[i].len);
    out += f->keys[k].segs[i].len;
  }
}

static long long intval(const unsigned char *p, int len) {
  unsigned long long v = 0;
  for (int i = len - 1; i >= 0; i--) v = v << 8 | p[i];
  if (len < 8 && (p[len - 1] & 0x80)) v |= ~0ULL << (8 * len);
  return (long long)v;
}

static int keycmp(bfile *f, int k, const unsigned char *a, const unsigned char *b) {
  for (int i = 0; i < f->keys[k].nsegs; i++) {
    segment *s = &f->keys[k].segs[i];
    int c = 0;
    if (s->type == 'z') {
      for (int j = 0; j < s->len && !c; j++) {
        c = (a[j] > b[j]) - (a[j] < b[j]);
        if (!a[j]) break;
      }
    } else if (s->type == 'i') {
      long long x = intval(a, s->len), y = intval(b, s->len);
      c = (x > y) - (x < y);
    } else {
      c = memcmp(a, b, s->len);
    }
    if (c) return c;
    a += s->len;
    b += s->len;
  }
  return 0;
}

/* The slot of the record along key k that op (5 equal, 8 greater, 9 greater or equal, 10 less,
 * 11 less or equal, 12 first, 13 last) picks for the key value val; -1 if none. */
static int find(bfile *f, int k, const unsigned char *val, int op) {
  unsigned char kr[KEYMAX], best_key[KEYMAX];
  int best = -1, lowest = op == 5 || op == 8 || op == 9 || op == 12;
  for (int s = 0; s < f->nslots; s++) {
    if (!f->slots[s]) continue;
    keyof(f, k, f->slots[s], kr);
    if (op <= 11) {
      int c = keycmp(f, k, kr, val);
      if (op == 5 ? c != 0 : op == 8 ? c <= 0 : op == 9 ? c < 0 : op == 10 ? c >= 0 : c > 0) continue;
    }
    if (best < 0 || (keycmp(f, k, kr, best_key) < 0) == lowest) {
      best = s;
      memcpy(best_key, kr, f->keys[k].len);
    }
  }
  return best;
}

/* How many records come before slot along key k (k < 0: in physical order). */
static int rank(bfile *f, int k, int slot) {
  unsigned char ks[KEYMAX], kt[KEYMAX];
  int r = 0;
  if (k >= 0) keyof(f, k, f->slots[slot], ks);
  for (int t = 0; t < f->nslots; t++) {
    if (!f->slots[t] || t == slot) continue;
    if (k < 0) r += t < slot;
    else {
      keyof(f, k, f->slots[t], kt);
      r += keycmp(f, k, kt, ks) < 0;
    }
  }
  return r;
}

static int count(bfile *f) {
  int n = 0;
  for (int s = 0; s < f->nslots; s++) n += f->slots[s] != NULL;
  return n;
}

/* The next live slot from slot in direction dir; -1 if none. */
static int step(bfile *f, int slot, int dir) {
  for (slot += dir; slot >= 0 && slot < f->nslots; slot += dir)
    if (f->slots[slot]) return slot;
  return -1;
}

/* Whether rec's value of any key already stands in a record other than slot except. */
static int duplicate(bfile *f, const unsigned char *rec, int except) {
  unsigned char kr[KEYMAX], kt[KEYMAX];
  for (int k = 0; k < f->nkeys; k++) {
    keyof(f, k, rec, kr);
    for (int t = 0; t < f->nslots; t++) {
      if (!f->slots[t] || t == except) continue;
      keyof(f, k, f->slots[t], kt);
      if (!keycmp(f, k, kr, kt)) return 1;
    }
  }
  return 0;
}

static int locked_by_other(int h, int slot) {
  for (int i = 0; i < MAXHANDLES; i++) {
    if (i == h || handles[i].f != handles[h].f) continue;
    if (handles[i].single == slot) return 1;
    for (int j = 0; j < handles[i].nmulti; j++)
      if (handles[i].multi[j] == slot) return 1;
  }
  return 0;
}

static void set_current(unsigned char *pb, int slot) {
  int v = slot + 1;
  memcpy(pb + 4, &v, 4);
}

static void return_key(bfile *f, int k, int slot, unsigned char *key, short klen) {
  if (key && k >= 0 && k < f->nkeys && klen >= f->keys[k].len) keyof(f, k, f->slots[slot], key);
}

static int insert(handle *h, const unsigned char *rec, int len, int *slot) {
  bfile *f = h->f;
  if (h->mode == -2) return 46;
  if (len != f->reclen) return 22;
  if (duplicate(f, rec, -1)) return 5;
  *slot = add_slot(f, memcpy(malloc(len), rec, len));
  save(f);
  return 0;
}

/* The current directory of SetDirectory, at first the process's own. */
static char *directory(void) {
  if (!curdir[0] && !getcwd(curdir, sizeof curdir)) strcpy(curdir, "/");
  return curdir;
}

static void resolve(const char *name, char *out) {
  if (name[0] == '/') snprintf(out, PATH_MAX, "%s", name);
  else snprintf(out, PATH_MAX, "%s/%s", directory(), name);
}

static short open_file(unsigned char *pb, const unsigned char *data, short dlen, const char *name,
                       short mode, const unsigned char *client) {
  char path[PATH_MAX], real[PATH_MAX], sent[256] = "";
  struct stat st;
  bfile *f;
  int h;
  resolve(name, path);
  if (!realpath(path, real) || stat(real, &st) || !S_ISREG(st.st_mode)) return 12;
  for (f = files; f && strcmp(f->path, real); f = f->next) {}
  if (f) {
    for (int i = 0; i < MAXHANDLES; i++)
      if (handles[i].f == f && (mode == -4 || handles[i].mode == -4)) return 85;
  } else {
    f = calloc(1, sizeof *f);
    strcpy(f->path, real);
    if (load(f)) {
      free(f);
      return 12;
    }
    f->next = files;
    files = f;
  }
  if (data && dlen > 0) snprintf(sent, sizeof sent, "%.*s", dlen, (const char *)data);
  for (h = 0; h < MAXHANDLES && handles[h].f; h++) {}
  if ((f->owner[0] && strcmp(f->owner, sent)) || h == MAXHANDLES) {
    if (!f->refs) {
      files = f->next;
      free_file(f);
    }
    return h == MAXHANDLES ? 87 : 51;
  }
  f->refs++;
  handles[h] = (handle){ f, mode, -1, 0, { 0 } };
  h++;
  memset(pb, 0, 24);
  memcpy(pb, &h, 4);
  if (client) memcpy(pb + 8, client, 16);
  return 0;
}

static void close_file(unsigned char *pb, int h) {
  bfile *f = handles[h].f, **p;
  handles[h].f = NULL;
  memset(pb, 0, 24);
  if (--f->refs) return;
  for (p = &files; *p != f; p = &(*p)->next) {}
  *p = f->next;
  free_file(f);
}

static short call(unsigned short opcode, unsigned char *pb, unsigned char *data, short *dlen,
                  unsigned char *key, short klen, short knum, const unsigned char *client) {
  int op = opcode % 100, bias = opcode / 100 * 100, h, cur, slot = -1;
  unsigned char kbuf[KEYMAX];
  handle *hd;
  bfile *f;
  if (op == 0) return open_file(pb, data, *dlen, (const char *)key, knum, client);
  if (op == 17) {
    char path[PATH_MAX];
    struct stat st;
    resolve((const char *)key, path);
    if (stat(path, &st) || !S_ISDIR(st.st_mode)) return 35;
    strcpy(curdir, path);
    return 0;
  }
  if (op == 18) {
    snprintf((char *)key, klen, "%s", directory());
    return 0;
  }
  if (!memchr(known, op, sizeof known)) return 1;
  if (!pb) return 3;
  memcpy(&h, pb, 4);
  if (h < 1 || h > MAXHANDLES || !handles[h - 1].f || (client && memcmp(client, pb + 8, 16))) return 3;
  hd = &handles[--h];
  f = hd->f;
  memcpy(&cur, pb + 4, 4);
  if (--cur >= f->nslots || (cur >= 0 && !f->slots[cur])) cur = -1;
  switch (op) {
  case 1:
    close_file(pb, h);
    return 0;
  case 2: {
    int st = insert(hd, data, *dlen, &slot);
    if (st) return st;
    set_current(pb, slot);
    return_key(f, knum, slot, key, klen);
    return 0;
  }
  case 3: case 4:
    if (hd->mode == -2) return 46;
    if (cur < 0) return 8;
    if (locked_by_other(h, cur)) return 84;
    if (op == 4) {
      free(f->slots[cur]);
      f->slots[cur] = NULL;
      set_current(pb, -1);
    } else {
      if (*dlen != f->reclen) return 22;
      if (duplicate(f, data, cur)) return 5;
      memcpy(f->slots[cur], data, f->reclen);
      return_key(f, knum, cur, key, klen);
    }
    save(f);
    return 0;
  case 15: {
    /* The file spec (16 bytes), then a 16-byte spec for each key segment: position (from 1),
     * length, flags (0x10 more segments follow, 0x100 extended type), key count, type. */
    int n = 16;
    for (int k = 0; k < f->nkeys; k++) n += 16 * f->keys[k].nsegs;
    if (*dlen < n) return 22;
    memset(data, 0, n);
    memcpy(data, &(short){ f->reclen }, 2);
    memcpy(data + 2, &(short){ f->page }, 2);
    data[4] = f->nkeys;
    data[5] = f->version;
    memcpy(data + 6, &(int){ count(f) }, 4);
    n = 16;
    for (int k = 0; k < f->nkeys; k++)
      for (int j = 0; j < f->keys[k].nsegs; j++, n += 16) {
        segment *sg = &f->keys[k].segs[j];
        memcpy(data + n, &(short){ sg->off + 1 }, 2);
        memcpy(data + n + 2, &(short){ sg->len }, 2);
        memcpy(data + n + 4, &(short){ 0x100 | (j + 1 < f->keys[k].nsegs ? 0x10 : 0) }, 2);
        memcpy(data + n + 6, &(int){ count(f) }, 4);
        data[n + 10] = sg->type == 'z' ? 11 : sg->type == 'i' ? 1 : 14;
      }
    *dlen = n;
    return 0;
  }
  case 22:
    if (cur < 0) return 8;
    memcpy(data, &cur, 4);
    *dlen = 4;
    return 0;
  case 27:
    if (knum == 0) hd->single = -1;
    else if (knum == -2) hd->nmulti = 0;
    else if (knum == -1 && *dlen >= 4) {
      memcpy(&slot, data, 4);
      for (int j = 0; j < hd->nmulti; j++)
        if (hd->multi[j] == slot) hd->multi[j--] = hd->multi[--hd->nmulti];
    }
    return 0;
  case 30:
    f->owner[0] = 0;
    save(f);
    return 0;
  case 40: {
    short rows, done = 0;
    int st = 0, off = 2;
    memcpy(&rows, data, 2);
    while (done < rows && !st) {
      short len;
      memcpy(&len, data + off, 2);
      st = insert(hd, data + off + 2, len, &slot);
      done += !st;
      off += 2 + len;
    }
    memcpy(data, &done, 2);
    if (done) {
      set_current(pb, slot);
      return_key(f, knum, slot, key, klen);
    }
    return st;
  }
  }
  if ((op <= 13 || op >= 44) && (knum >= f->nkeys || (knum < 0 && op != 44))) return 6;
  if ((op == 5 || (op >= 8 && op <= 11) || op == 45) && klen < f->keys[knum].len) return 21;
  if (op != 45 && *dlen < f->reclen) return 22;
  switch (op) {
  case 5: case 8: case 9: case 10: case 11:
    slot = find(f, knum, key, op);
    if (slot < 0) return op == 5 ? 4 : 9;
    break;
  case 6: case 7:
    if (cur < 0) return 8;
    keyof(f, knum, f->slots[cur], kbuf);
    slot = find(f, knum, kbuf, op == 6 ? 8 : 10);
    break;
  case 12: case 13:
    slot = find(f, knum, NULL, op);
    break;
  case 23:
    memcpy(&slot, data, 4);
    if (slot < 0 || slot >= f->nslots || !f->slots[slot]) return 43;
    break;
  case 24: case 35:
    if (cur < 0) return 8;
    slot = step(f, cur, op == 24 ? 1 : -1);
    break;
  case 33: case 34:
    slot = op == 33 ? step(f, -1, 1) : step(f, f->nslots, -1);
    break;
  case 44: {
    short pct;
    int n = count(f);
    memcpy(&pct, data, 2);
    for (int s = 0; s < f->nslots && n; s++)
      if (f->slots[s] && rank(f, knum, s) == (pct * (n - 1) + 5000) / 10000) slot = s;
    break;
  }
  case 45: {
    int n = count(f);
    slot = find(f, knum, key, 5);
    if (slot < 0) return 4;
    memcpy(data, &(short){ n > 1 ? rank(f, knum, slot) * 10000 / (n - 1) : 0 }, 2);
    return 0;
  }
  }
  if (slot < 0) return 9;
  if (bias && locked_by_other(h, slot)) return 84;
  hd->single = -1;
  if (bias == 100 || bias == 200) hd->single = slot;
  else if (bias && hd->nmulti < MAXLOCKS) hd->multi[hd->nmulti++] = slot;
  memcpy(data, f->slots[slot], f->reclen);
  *dlen = f->reclen;
  if (op <= 13) return_key(f, knum, slot, key, klen);
  set_current(pb, slot);
  return 0;
}

short BTRCALL(unsigned short op, unsigned char *pb, unsigned char *data, short *dlen,
              unsigned char *key, short klen, short knum) {
  pthread_mutex_lock(&mutex);
  short st = call(op, pb, data, dlen, key, klen, knum, NULL);
  pthread_mutex_unlock(&mutex);
  return st;
}

short BTRCALLID(unsigned short op, unsigned char *pb, unsigned char *data, short *dlen,
                unsigned char *key, short klen, short knum, unsigned char *client) {
  pthread_mutex_lock(&mutex);
  short st = call(op, pb, data, dlen, key, klen, knum, client);
  pthread_mutex_unlock(&mutex);
  return st;
}
