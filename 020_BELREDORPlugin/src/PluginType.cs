using System;

namespace BELREDOR.Plugin
{
    public enum PluginType
    {
        Message,                    // Chat Object 전송
        CloseChat,                  // Close Chat Object 전송
        Typing,                     // Typing Message 전송
        SendFile,                   // 파일 전송
        InviteAgent,                // 회원 추가
        CHAT_ROOM,                  // 그룹 채팅방
        NONE                        // 없음
    }
}
