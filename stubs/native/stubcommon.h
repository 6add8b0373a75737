/* Shared helpers of the native stand-ins. */
#ifndef STUBCOMMON_H
#define STUBCOMMON_H
#endif
