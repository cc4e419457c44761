/* Stand-in for the psxfin.exe emulator: it emulates nothing. It maps 2 MB of "RAM" and the
 * 140-byte register block (r0-r31, pc, hi, lo) below 4 GB and puts 32-bit pointers to them at
 * the two fixed addresses that PsxfinMemory reads. With a file argument RAM starts from that
 * 2 MB dump, else from zeros. While it runs, a 32-bit frame counter at RAM offset 0x40 counts
 * up about 60 times a second, and v0 and pc move with it, as a running game would.
 * It runs until it is killed. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define RAM_POINTER_ADDRESS 0x5C7F00
#define REGISTERS_POINTER_ADDRESS 0x5C7F04
#define RAM_ADDRESS 0x10000000
#define RAM_SIZE 2097152
#define FRAME_COUNTER_OFFSET 0x40

int main(int argc, char **argv)
{
    void *image = mmap((void *)(RAM_POINTER_ADDRESS & ~0xFFF), 4096, PROT_READ | PROT_WRITE,
                       MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
    uint8_t *ram = mmap((void *)RAM_ADDRESS, RAM_SIZE + 4096, PROT_READ | PROT_WRITE,
                        MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
    if (image == MAP_FAILED || ram == MAP_FAILED) {
        perror("psxfin: mmap");
        return 1;
    }
    uint32_t *registers = (uint32_t *)(ram + RAM_SIZE);

    if (argc > 1) {
        FILE *dump = fopen(argv[1], "rb");
        if (!dump || fread(ram, 1, RAM_SIZE, dump) != RAM_SIZE) {
            fprintf(stderr, "psxfin: %s is not a 2 MB RAM dump\n", argv[1]);
            return 1;
        }
        fclose(dump);
    }

    *(volatile uint32_t *)RAM_POINTER_ADDRESS = (uint32_t)(uintptr_t)ram;
    *(volatile uint32_t *)REGISTERS_POINTER_ADDRESS = (uint32_t)(uintptr_t)registers;

    registers[29] = 0x801FFF00; /* sp */
    for (;;) {
        uint32_t frame;
        memcpy(&frame, ram + FRAME_COUNTER_OFFSET, 4);
        frame++;
        memcpy(ram + FRAME_COUNTER_OFFSET, &frame, 4);
        registers[2] = frame;                                 /* v0 */
        registers[32] = 0x80010000 + (frame * 4) % 0x1000;    /* pc */
        usleep(16667);
    }
}
