/*
 * Stand-in for daq_int.dll, the acquisition library, which is a Windows DLL that can't be had
 * here. It is not the real library: it does the two calls the program makes, in the plainest
 * form. The build compiles it into libdaq_int.so beside the program, where Mono finds
 * "daq_int.dll".
 *
 * Return codes, as the program reads them: 0 done, 2 a data file can't be read, 3 the list
 * can't be opened.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_PATH_LENGTH 4096

static void trim_line_end(char *line)
{
    size_t length = strlen(line);

    while (length > 0 && (line[length - 1] == '\n' || line[length - 1] == '\r'))
        line[--length] = '\0';
}

static int can_read(const char *path)
{
    FILE *file = fopen(path, "rb");

    if (file == NULL)
        return 0;
    fclose(file);
    return 1;
}

static int copy_file(const char *sourcePath, const char *destinationPath)
{
    FILE *source = fopen(sourcePath, "rb");
    FILE *destination;
    char buffer[65536];
    size_t count;

    if (source == NULL)
        return 0;
    destination = fopen(destinationPath, "wb");
    if (destination == NULL) {
        fclose(source);
        return 0;
    }
    while ((count = fread(buffer, 1, sizeof buffer, source)) > 0)
        fwrite(buffer, 1, count, destination);
    fclose(source);
    fclose(destination);
    return 1;
}

int RipRawImages(char *inputDir, char *outputDir, int cycleNumber, int saveRaw, int deleteOriginal,
                 int collectDeinterlacingInfo, int performDeinterlacing, int performMIP)
{
    char listPath[MAX_PATH_LENGTH], block[MAX_PATH_LENGTH], blockPath[MAX_PATH_LENGTH];
    char outputPath[MAX_PATH_LENGTH];
    FILE *list;

    fprintf(stderr, "daq_int stand-in: RipRawImages(\"%s\", \"%s\", %d, %d, %d, %d, %d, %d)\n",
            inputDir, outputDir, cycleNumber, saveRaw, deleteOriginal,
            collectDeinterlacingInfo, performDeinterlacing, performMIP);

    snprintf(listPath, sizeof listPath, "%s/Cycle%05d_Filelist.txt", inputDir, cycleNumber);
    list = fopen(listPath, "r");
    if (list == NULL)
        return 3;

    while (fgets(block, sizeof block, list) != NULL) {
        trim_line_end(block);
        if (block[0] == '\0')
            continue;
        snprintf(blockPath, sizeof blockPath, "%s/%s", inputDir, block);
        /* The first of the two deinterlacing passes only reads the blocks. */
        if (collectDeinterlacingInfo) {
            if (!can_read(blockPath)) {
                fclose(list);
                return 2;
            }
            continue;
        }
        snprintf(outputPath, sizeof outputPath, "%s/%s.tif", outputDir, block);
        if (!copy_file(blockPath, outputPath)) {
            fclose(list);
            return 2;
        }
        if (saveRaw) {
            snprintf(outputPath, sizeof outputPath, "%s/%s.raw", outputDir, block);
            copy_file(blockPath, outputPath);
        }
        if (deleteOriginal)
            remove(blockPath);
    }
    fclose(list);
    return 0;
}

int PerformCSVConversion(const char *conversionInfoFilename, const char *inputDir,
                         const char *outputDir, int deleteRAW)
{
    char recording[MAX_PATH_LENGTH], recordingPath[MAX_PATH_LENGTH], csvPath[MAX_PATH_LENGTH];
    unsigned char sample[2];
    FILE *list, *source, *csv;

    fprintf(stderr, "daq_int stand-in: PerformCSVConversion(\"%s\", \"%s\", \"%s\", %d)\n",
            conversionInfoFilename, inputDir, outputDir, deleteRAW);

    list = fopen(conversionInfoFilename, "r");
    if (list == NULL)
        return 3;

    while (fgets(recording, sizeof recording, list) != NULL) {
        trim_line_end(recording);
        if (recording[0] == '\0')
            continue;
        snprintf(recordingPath, sizeof recordingPath, "%s/%s", inputDir, recording);
        snprintf(csvPath, sizeof csvPath, "%s/%s.csv", outputDir, recording);
        source = fopen(recordingPath, "rb");
        if (source == NULL) {
            fclose(list);
            return 2;
        }
        csv = fopen(csvPath, "w");
        if (csv == NULL) {
            fclose(source);
            fclose(list);
            return 2;
        }
        while (fread(sample, 1, 2, source) == 2)
            fprintf(csv, "%d\n", (short)(sample[0] | (sample[1] << 8)));
        fclose(csv);
        fclose(source);
        if (deleteRAW)
            remove(recordingPath);
    }
    fclose(list);
    return 0;
}
