/* Stand-in for the game with a map loaded: `halo MAPFILE` places the map's 2048-byte header at
   HeaderAddress and its metadata block at IndexAddress in its own memory, where HaloMemoryMap reads
   them, prints one line when ready and waits until it is killed. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define HEADER_ADDRESS 0x6A807Cu
#define INDEX_ADDRESS 0x40440000u
#define HEADER_SIZE 2048

/* Maps fresh pages over [address, address + size) without replacing any mapping, and copies bytes there. */
static void place(uintptr_t address, const unsigned char *bytes, size_t size)
{
    uintptr_t page = (uintptr_t)sysconf(_SC_PAGESIZE);
    uintptr_t start = address & ~(page - 1);
    size_t length = (address + size - start + page - 1) & ~(page - 1);
    void *at = mmap((void *)start, length, PROT_READ | PROT_WRITE,
                    MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
    if (at != (void *)start) {
        fprintf(stderr, "halo: cannot map %#lx\n", (unsigned long)start);
        exit(1);
    }
    memcpy((void *)address, bytes, size);
}

int main(int argc, char **argv)
{
    FILE *file;
    unsigned char *map;
    long size;
    int32_t index_offset, meta_size;

    if (argc != 2) {
        fprintf(stderr, "usage: halo MAPFILE\n");
        return 1;
    }
    file = fopen(argv[1], "rb");
    if (!file) {
        perror(argv[1]);
        return 1;
    }
    fseek(file, 0, SEEK_END);
    size = ftell(file);
    rewind(file);
    if (size < HEADER_SIZE) {
        fprintf(stderr, "halo: %s: too short for a map header\n", argv[1]);
        return 1;
    }
    map = malloc(size);
    if (!map || fread(map, 1, size, file) != (size_t)size) {
        fprintf(stderr, "halo: %s: cannot be read\n", argv[1]);
        return 1;
    }
    fclose(file);
    memcpy(&index_offset, map + 16, 4);
    memcpy(&meta_size, map + 20, 4);
    if (index_offset < 0 || meta_size <= 0 || (long)index_offset + meta_size > size) {
        fprintf(stderr, "halo: %s: metadata runs past the end of the file\n", argv[1]);
        return 1;
    }
    place(HEADER_ADDRESS, map, HEADER_SIZE);
    place(INDEX_ADDRESS, map + index_offset, (size_t)meta_size);
    printf("halo: %s loaded, metadata %d bytes\n", argv[1], meta_size);
    fflush(stdout);
    for (;;)
        pause();
}
